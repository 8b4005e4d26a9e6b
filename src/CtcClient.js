// Client functions the code-behinds of several pages wire; each of those pages includes this file.
// showRow: a contact's header row shows or hides its details row (ContactInfo, ContactInfo2, ContactInfo3).
function showRow(n) {
    var r = document.getElementById('row' + n), a = document.getElementById('rowarrow' + n), hide = r.style.display != 'none';
    r.style.display = hide ? 'none' : '';
    if (a) a.style.transform = hide ? 'rotate(-90deg)' : ''; }
// TogglePanels: btnViewTog (the search bars' and LSPicker's ChangeDisplay) hides or shows the search panels as the page does on the
// server (UpdateDisplay), and sets the frameset's top frame height.
function TogglePanels(b, ids, height) {
    var hide = document.getElementById(ids[0]).style.display != 'none', f = window.parent.document.getElementById('frmTop');
    for (var i = 0; i < ids.length; i++) document.getElementById(ids[i]).style.display = hide ? 'none' : '';
    b.value = hide ? 'Show' : 'Hide';
    if (f) f.style.height = hide ? height : ''; }
// ChangeAddress: the address boxes of ORoleDetails/ORoleDetails2 call it; saving with cbxUpdateAll ticked copies the address to the
// organisation's other contacts.
var AddrAsked = false;
function ChangeAddress() {
    var c = document.getElementById('cbxUpdateAll');
    if (c && !c.checked && !AddrAsked) { AddrAsked = true; c.checked = confirm('The address has changed.\nUpdate the address of the other contacts of this organisation too?'); } }
// showAdv: a reminder's imgRemind asks for its date and time (SingleContact, PjtContact); imgArray is filled by the grid's startup script.
var imgArray = new Array();
function showAdv(id, n) {
    var t = document.getElementById(id), d = document.getElementById(id.replace('txtRemindTime', 'txtRemindDate'));
    var v = prompt('Reminder ' + n + ' on (d MMM yyyy HH:mm)', (d.value + ' ' + t.value).replace(/^\s+|\s+$/g, ''));
    if (v == null) return;
    var m = /^\s*(.*?)\s*(\d{1,2}:\d\d)?\s*$/.exec(v);
    d.value = m[1]; t.value = m[2] || ''; }
// doWordCount: txtMsg counts its words and characters into spnWordCount (SingleContact, EventScheduler).
function doWordCount() {
    var t = document.getElementById('txtMsg').value, w = t.replace(/^\s+|\s+$/g, '');
    document.getElementById('spnWordCount').innerHTML = (w == '' ? 0 : w.split(/\s+/).length) + ' words, ' + t.length + ' characters'; }
// ShowPreview: a Preview link shows the message URL in frmPreview; a local URL (/...) gets the application's path (EventScheduler, GroupComms).
function ShowPreview(u) { document.getElementById('frmPreview').src = (u.charAt(0) == '/' ? '/' + window.location.pathname.split('/')[1] : '') + u; }
