// Posts a page request to the plugin (the server hands it to the plugin's PostBackProc) and applies
// the page actions of the answer.
function zbEl(sel) { return sel ? document.querySelector(sel) : null; }
function zbVal(sel) { var e = zbEl(sel); return e ? e.value : ''; }
function zbSetVal(sel, v) { var e = zbEl(sel); if (e) e.value = v; }
function zbText(sel, t) { var e = zbEl(sel); if (e) e.textContent = t; }
function zbShow(sel) { var e = zbEl(sel); if (e) e.style.display = ''; }
function zbHide(sel) { var e = zbEl(sel); if (e) e.style.display = 'none'; }
function zbStep(sel, n) {
  var s = zbEl(sel); if (!s) return;
  s.dataset.step = n;
  s.querySelectorAll('.step').forEach(function (li) { li.style.display = li.dataset.step == n ? '' : 'none'; });
}
function zbPost(req, done) {
  fetch(location.pathname, {method: 'POST', headers: {'Content-Type': 'application/json'}, body: JSON.stringify(req)})
    .then(function (r) { return r.text(); })
    .then(function (t) {
      var r = {}; try { r = JSON.parse(t); } catch (e) { alert(t); return; }
      if (r.error && typeof r.error === 'string' && !done) alert(r.error);
      zbApply(r.page_actions || []);
      if (done) done(r);
    });
}
function zbApply(actions) {
  actions.forEach(function (a) {
    var e = zbEl(a.action === 'callback' || a.action === 'download_file' ? null : a.selector);
    switch (a.action) {
      case 'show': if (e) e.style.display = ''; break;
      case 'hide': if (e) e.style.display = 'none'; break;
      case 'set_text': if (e) e.textContent = a.value; break;
      case 'set_html': if (e) e.innerHTML = a.value; break;
      case 'set_value': if (e) e.value = a.value; break;
      case 'add_class': if (e) e.classList.add(a.value); break;
      case 'remove_class': if (e) e.classList.remove(a.value); break;
      case 'add_prop': if (e) e[a.value] = true; break;
      case 'remove_prop': if (e) e[a.value] = false; break;
      case 'scroll_bot': if (e && e.closest('div')) e.closest('div').scrollTop = 1e9; break;
      case 'next_step': zbStep(a.selector, +e.dataset.step + 1); break;
      case 'prev_step': zbStep(a.selector, +e.dataset.step - 1); break;
      case 'set_step': zbStep(a.selector, +a.value); break;
      case 'popwarningmessage': case 'popsuccessmessage': case 'alert': alert(a.value); break;
      case 'callback': setTimeout(function () { zbPost(JSON.parse(a.value)); }, +a.selector); break;
      case 'download_file':
        var l = document.createElement('a'); l.href = a.selector; l.download = a.value; document.body.appendChild(l); l.click(); l.remove(); break;
      case 'set_src_attr': if (e) e.src = a.value; break;
      case 'set_scrolling_attr': if (e) e.setAttribute('scrolling', a.value); break;
      // init_select, init_tooltips, destroy_feedback: the plain widgets need no set-up.
    }
  });
}
document.addEventListener('DOMContentLoaded', function () { zbStep('#process-stepper', 1); });
