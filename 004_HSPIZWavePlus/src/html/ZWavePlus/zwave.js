// Posts a page request to the plugin (the server hands it to the plugin's PostBackProc) and applies
// the page actions of the answer; wires the buttons that the plugin's generated HTML carries.
function zwEl(sel) { try { return sel ? document.querySelector(sel) : null; } catch (e) { return null; } }
function zwVal(sel) { var e = zwEl(sel); return e ? (e.type === 'checkbox' ? String(e.checked) : e.value) : ''; }
function zwStep(sel, n) {
  var s = zwEl(sel); if (!s) return;
  s.dataset.step = n;
  s.querySelectorAll('.step').forEach(function (li) { li.style.display = li.dataset.step == n ? '' : 'none'; });
}
function zwPost(req, done) {
  fetch(location.pathname, {method: 'POST', headers: {'Content-Type': 'application/json'}, body: JSON.stringify(req)})
    .then(function (r) { return r.text(); })
    .then(function (t) {
      var r = {}; try { r = JSON.parse(t); } catch (e) { alert(t); return; }
      if (r.error && typeof r.error === 'string') alert(r.error);
      zwApply(r.page_actions || []);
      if (done) done(r);
    });
}
function zwApply(actions) {
  actions.forEach(function (a) {
    var e = a.action === 'callback' ? null : zwEl(a.selector);
    switch (a.action) {
      case 'show': case 'show_dialog': if (e) e.style.display = ''; break;
      case 'hide': case 'hide_dialog': if (e) e.style.display = 'none'; break;
      case 'set_text': if (e) e.textContent = a.value; break;
      case 'set_html': if (e) e.innerHTML = a.value; break;
      case 'set_value': if (e) e.value = a.value; break;
      case 'set_data_orig': if (e) e.dataset.orig = a.value; break;
      case 'set_home_id_attr': if (e) e.dataset.homeId = a.value; break;
      case 'set_node_id_attr': if (e) e.dataset.nodeId = a.value; break;
      case 'add_class': if (e) e.classList.add(a.value); break;
      case 'remove_class': if (e) e.classList.remove(a.value); break;
      case 'add_prop': if (e) e[a.value] = true; break;
      case 'remove_prop': if (e) e[a.value] = false; break;
      case 'scroll_bot': if (e && e.closest('div')) e.closest('div').scrollTop = 1e9; break;
      case 'next_step': zwStep(a.selector, +e.dataset.step + 1); break;
      case 'set_step': zwStep(a.selector, +a.value); break;
      case 'popwarningmessage': case 'popsuccessmessage': alert(a.value); break;
      case 'pophtmlsuccessmessage': var d = document.createElement('div'); d.innerHTML = a.value; alert(d.textContent); break;
      case 'reload_page': location.reload(); break;
      case 'callback': setTimeout(function () { zwPost(JSON.parse(a.value)); }, +a.selector); break;
      case 'select_device': case 'select_function': if (window.zwOnSelect) window.zwOnSelect(a.action); break;
      // init_select, init_tooltips, destroy_feedback: the plain widgets need no set-up.
    }
  });
}
// Buttons of the HTML that the settings, manage-devices and manage-locks pages build.
document.addEventListener('click', function (ev) {
  var b = ev.target.closest('button, a'); if (!b) return;
  var n = b.dataset.networkId, id = function (p) { return zwVal('#' + p + n); };
  var iface = function () {
    return {'network-id': n, 'iface-con-type': id('connection-type-'), 'serial-port': zwVal('#serial-port-' + n) || id('network-url-') || id('znet-'),
      'sec-key-s2un': id('sec-key-s2un-'), 'sec-key-s2au': id('sec-key-s2au-'), 'sec-key-s2ac': id('sec-key-s2ac-'), 'sec-key-s0': id('sec-key-s0-'),
      'sec-key-lr-s2au': id('sec-key-lr-s2au-'), 'sec-key-lr-s2ac': id('sec-key-lr-s2ac-')};
  };
  var c = b.classList;
  if (c.contains('save-settings-btn')) { var r = iface(); r.request = 'save-interface-settings'; zwPost(r); }
  else if (c.contains('save-zwavejs-settings-btn')) zwPost({request: 'save-zwavejs-settings', 'network-id': n, 'network-name': id('zwavejs-friendly-name-'),
    external: id('zwavejs-external-'), 'ip-address': id('zwavejs-ipaddress-'), 'ws-port': id('zwavejs-wsport-'), 'ui-port': id('zwavejs-uiport-'), 'show-front-end': id('zwavejs-show-front-end-')});
  else if (c.contains('enable-network-btn')) zwPost({request: 'enable-network', 'network-id': n});
  else if (c.contains('disable-network-btn')) zwPost({request: 'disable-network', 'network-id': n});
  else if (c.contains('restart-network-btn')) zwPost({request: 'restart-network', 'network-id': n});
  else if (c.contains('delete-network-btn')) { if (confirm('Delete this network?')) zwPost({request: 'delete-network', 'network-id': n}); }
  else if (c.contains('import-keys-btn')) zwPost({request: 'import-security-keys', 'network-id': n});
  else if (b.id === 'save-logging-settings-btn') zwPost({request: 'save-logging-settings', 'log-level': zwVal('#settings-logging-loglevel'), 'file-log-level': zwVal('#settings-logging-fileloglevel'),
    'log-to-file': zwVal('#settings-logging-logtofileenabled'), 'max-file-size': zwVal('#settings-logging-maxfilesize'), 'max-archive-files': zwVal('#settings-logging-maxarchivefiles')});
  else if (c.contains('device-action')) zwPost({request: 'reimport-device', 'home-id': b.dataset.homeId, 'node-id': b.dataset.nodeId});
  else if (c.contains('create-hs-devices')) zwPost({request: 'reimport-all-devices', 'home-id': b.dataset.homeId, 'node-id': '0'});
  else if (c.contains('convert-event-actions')) zwPost({request: 'convert-legacy-event-actions', 'home-id': b.dataset.homeId, 'node-id': '0'});
  else if (c.contains('code-action')) {
    var d = b.dataset, base = {'home-id': d.homeId, 'node-id': d.nodeId};
    if (d.codeAction === 'reload') { base.request = 'reload-codes'; zwPost(base); }
    else if (d.codeAction === 'create') { base.request = 'show-create-code-dialog'; zwPost(base); }
    else if (d.codeAction === 'delete') { if (confirm('Delete code ' + d.codeId + '?')) { base.request = 'delete-code'; base['code-id'] = d.codeId; zwPost(base); } }
    else if (d.codeAction === 'edit') { var s = zwEl('#edit-code-save'); s.dataset.homeId = d.homeId; s.dataset.nodeId = d.nodeId; s.dataset.codeId = d.codeId;
      zwEl('#edit-code-value').value = d.codeValue || ''; zwEl('#edit-alias').value = d.alias || ''; zwEl('#edit_code').style.display = ''; }
  }
});
document.addEventListener('change', function (ev) {
  var s = ev.target;
  if (s.classList && s.classList.contains('connection-type')) zwPost({request: 'change-interface-connection-type', 'network-id': s.dataset.networkId, 'iface-con-type': s.value});
});
document.addEventListener('DOMContentLoaded', function () { zwStep('#process-stepper', 1); });
