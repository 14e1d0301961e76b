// Page script: posts what a control (data-jq, data-page, data-submit) or a form asks for, and applies the
// server's reply {"pageCommandsPre":[[k,v]],"pageCommands":[[k,v]],"divToUpdate":[[id,html]],"propertySet":[[id,v]]}.
(function () {
  var timers = {};

  function curPage() { return location.pathname.replace(/^\//, '') || 'devices.html'; }
  function byId(id) { return document.getElementById(id) || document.getElementById(id + '_ID598385'); }
  function enc(k, v) { return encodeURIComponent(k) + '=' + encodeURIComponent(v == null ? '' : v); }

  // plain: a template page's form, posted as a browser posts it (a ticked box its value, "on" by default; an unticked one
  // not at all); else a widget form, whose boxes post "checked"/"unchecked" as the widget pages read them
  function formData(form, extra, plain) {
    var parts = [], seen = {};
    for (var i = 0; i < form.elements.length; i++) {
      var f = form.elements[i];
      if (!f.name || seen[f.name] || f.type === 'button' || f.type === 'submit') continue;
      if (f.type === 'radio' && !f.checked) continue;
      seen[f.name] = 1;
      if (f.type === 'checkbox' && plain) { if (f.checked) parts.push(enc(f.name, f.value || 'on')); else delete seen[f.name]; }
      else if (f.type === 'checkbox') parts.push(enc(f.name, f.checked ? 'checked' : 'unchecked'));
      else if (f.multiple) parts.push(enc(f.name, Array.prototype.filter.call(f.options, function (o) { return o.selected; }).map(function (o) { return o.value; }).join('|')));
      else parts.push(enc(f.name, f.value));
    }
    if (extra) parts.push(extra);
    return parts.join('&');
  }

  function showDialog(id, show) {
    var d = byId(id);
    if (!d) return;
    if (window.jQuery && jQuery.fn.dialog) { try { jQuery(d).dialog(show ? 'open' : 'close'); return; } catch (e) { } }
    d.style.display = show ? 'block' : 'none';
    d.classList.toggle('jqdialog_open', show);
  }

  function message(kind, text) {
    var m = byId('message');
    if (!m) { m = document.createElement('div'); m.id = 'message'; document.body.insertBefore(m, document.body.firstChild); }
    m.className = 'message ' + kind;
    m.innerHTML = text;
    m.style.display = 'block';
  }

  function setProperty(id, v) {
    var el = byId(id);
    if (!el) return;
    var i = v.indexOf('='), what = i < 0 ? v : v.substring(0, i), rest = i < 0 ? '' : v.substring(i + 1);
    var j = rest.indexOf('='), name = j < 0 ? rest : rest.substring(0, j), val = j < 0 ? '' : rest.substring(j + 1);
    switch (what) {
      case 'addattr': el.setAttribute(name, val); break;
      case 'removeattr': el.removeAttribute(name); break;
      case 'propclass': el[name] = (val === 'true' ? true : val === 'false' ? false : val); break;
      case 'appenddiv': el.insertAdjacentHTML('beforeend', rest); break;
      case 'progressbar': el.value = rest; var b = el.querySelector('.bar'); if (b) b.style.width = rest + '%'; break;
    }
  }

  function command(k, v, page) {
    switch (k.toLowerCase()) {
      case 'newpage': location.href = v; break;
      case 'refresh': if (String(v).toUpperCase() === 'TRUE') location.reload(); break;
      case 'popmessage': message('info', v); break;
      case 'popwarningmessage': message('warning', v); break;
      case 'popsuccessmessage': message('success', v); break;
      case 'data': window.jqLastData = v; break;
      case 'opendialog': showDialog(v, true); break;
      case 'closedialog': showDialog(v, false); break;
      case 'executefunction': try { (0, eval)(v); } catch (e) { } break;
      case 'slidingtabopen': slide(v, true); break;
      case 'slidingtabclose': slide(v, false); break;
      case 'starttimer': if (timers[page]) timers[page].start(); break;
      case 'stoptimer': if (timers[page]) timers[page].stop(); break;
      case 'starttimerrunonce': if (timers[page]) timers[page].tick(); break;
      case 'deletediv': var d = byId(v); if (d) d.parentNode.removeChild(d); break;
      case 'add_grid_item': case 'add_grid_item_fixed': case 'add_grid_item_rowcol':
        var g = byId('grid'); if (g) g.insertAdjacentHTML('beforeend', v); break;
    }
  }

  function applyReply(text, page) {
    var r;
    try { r = JSON.parse(text); } catch (e) { return; }
    if (!r || typeof r !== 'object') return;
    (r.pageCommandsPre || []).forEach(function (p) { command(p[0], p[1], page); });
    (r.divToUpdate || []).forEach(function (p) { var el = byId(p[0]); if (el) el.innerHTML = p[1]; });
    (r.propertySet || []).forEach(function (p) { setProperty(p[0], p[1]); });
    (r.pageCommands || []).forEach(function (p) { command(p[0], p[1], page); });
  }

  function jqPost(page, data, done) {
    page = page || curPage();
    var x = new XMLHttpRequest();
    x.open('POST', '/' + page.replace(/^\//, ''));
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    // a page that keeps a session of its own (bulk edit) names it to the server
    if (window.sessionLocal) x.setRequestHeader('sessionlocal', window.sessionLocal);
    x.onload = function () { applyReply(x.responseText, page); if (done) done(x.responseText); };
    x.send(data);
  }

  function slide(id, open) {
    var c = byId(id + '_content'), s = byId(id + '_sel'), u = byId(id + '_unsel');
    if (c) c.style.display = open ? '' : 'none';
    if (s) s.style.display = open ? '' : 'none';
    if (u) u.style.display = open ? 'none' : '';
  }

  window.jqAction = function (el, ev) {
    var kind = el.getAttribute('data-jq') || '', page = el.getAttribute('data-page') || curPage();
    var id = el.getAttribute('data-id') || el.id, name = el.name || el.getAttribute('name') || id;
    var form = el.form || (el.closest && el.closest('form'));
    var value = el.value;
    if (ev && ev.preventDefault && (kind === 'tab' || el.tagName === 'A')) ev.preventDefault();
    switch (kind) {
      case 'button': value = 'submit'; break;
      case 'check': value = el.checked ? 'checked' : 'unchecked'; break;
      case 'slide':
        var sid = el.getAttribute('data-for'), c = byId(sid + '_content'), open = !c || c.style.display === 'none';
        slide(sid, open);
        id = sid; name = el.getAttribute('data-name') || sid; value = ''; name = name + (open ? '_open' : '_close');
        break;
      case 'tab':
        var box = byId(el.getAttribute('data-for'));
        if (box) Array.prototype.forEach.call(box.querySelectorAll('.jqtabs_panel'), function (p) { p.style.display = p.id === id ? '' : 'none'; });
        if (!el.getAttribute('data-post')) return false;
        return jqPost(page, enc('id', id)), false;
      case 'textdialog':
        var t = prompt(el.getAttribute('data-caption') || '', el.value);
        if (t === null) return false;
        el.value = t; value = t; break;
      case 'dialogok': case 'dialog':
        var dlg = el.getAttribute('data-dialog');
        var dform = form || (byId(dlg) && byId(dlg).querySelector('form'));
        showDialog(dlg, false);
        return jqPost(page, dform ? formData(dform, enc(el.id || 'ok', 'submit')) : enc('id', el.id)), false;
      case 'dialogcancel':
        var dlg2 = el.getAttribute('data-dialog');
        showDialog(dlg2, false);
        if (byId(dlg2) && byId(dlg2).getAttribute('data-postcancel')) jqPost(page, enc('Cancel', 'True'));
        return false;
      case 'multi': case 'selector':
        var sel = byId(el.getAttribute('data-for')) || el;
        value = Array.prototype.filter.call(sel.options || [], function (o) { return o.selected; }).map(function (o) { return o.value; }).join('|');
        break;
    }
    if (el.getAttribute('data-submit') === '1' && form) jqPost(page, formData(form, enc(name, value)));
    else jqPost(page, enc('id', id) + '&' + enc(name, value));
    return false;
  };

  // a plain form of a template page: <form data-post> posts its fields (and the clicked button's name/value)
  window.jqSubmit = function (form, btn) {
    jqPost(form.getAttribute('data-page') || curPage(), formData(form, btn && btn.name ? enc(btn.name, btn.value) : '', true));
    return false;
  };

  window.jqTimer = function (page, fnData, interval, disabled) {
    var h = null, t = {
      tick: function () { jqPost(page, fnData()); },
      start: function () { if (!h && interval > 0) h = setInterval(t.tick, interval); },
      stop: function () { if (h) clearInterval(h); h = null; }
    };
    timers[page] = t;
    if (!disabled) t.start();
  };

  window.jqPost = jqPost;
  window.jqApplyReply = applyReply;

  document.addEventListener('submit', function (e) {
    var f = e.target;
    if (f.hasAttribute('data-post')) { e.preventDefault(); jqSubmit(f, e.submitter); }
  });
})();
