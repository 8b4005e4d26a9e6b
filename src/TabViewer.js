// The tab viewer of ContactViewer.htm and tabs.htm: loadTabs posts data to JSON.ashx?Action=<action>, lists the tabs it answers
// (RetData.Tbl rows; column name is the caption, column url the page; hidden rows left out) as links in #tabs, titles the page
// with RetData[title], and shows the first tab, or the one better(row, pick) prefers, in the frame ifrTab.
function loadTabs(action, data, title, name, url, better) {
    var x = new XMLHttpRequest();
    x.open('POST', 'JSON.ashx?Action=' + action);
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.onload = function () {
        var d = JSON.parse(x.responseText).d, tabs = document.getElementById('tabs'), pick = null;
        if (d.RetVal != -1) { tabs.textContent = d.RetMsg; return; }
        document.title = d.RetData[title];
        d.RetData.Tbl.Rows.forEach(function (r) {
            if (r[3]) return;
            var a = document.createElement('a');
            a.textContent = r[name]; a.href = r[url]; a.target = 'ifrTab';
            tabs.appendChild(a);
            if (!pick || (better && better(r, pick))) pick = a;
        });
        if (pick) document.getElementById('ifrTab').src = pick.href;
    };
    x.send('data=' + encodeURIComponent(JSON.stringify(data)));
}
