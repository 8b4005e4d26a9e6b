// Client functions the event and task editors' own scripts call (CalendarDetails, CalendarCommonDetails, CalendarDetails_RMS, TaskDetails); RefreshLock stands in each page.
function toggleTab(n) { document.getElementById('hSTabLink').value = n; }
function GetEventStartDate() { return document.getElementById('dtStart').value; }
function FollowUp(cid, intvl) { window.open(location.pathname + '?FCID=' + cid + '&intvl=' + intvl, 'f' + cid, 'width=700,height=500,resizable=1,scrollbars=1'); }
function CopyTask(cid) { window.open('TaskDetails.aspx?DCID=' + cid, 'd' + cid, 'width=700,height=500,resizable=1,scrollbars=1'); }
function LoadCatMod(ddl) { if (typeof CatURLs != 'undefined' && CatURLs[ddl.selectedIndex]) __doPostBack('LoadCatMod', ''); }
