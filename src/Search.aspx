<%@ Page Language="C#" AutoEventWireup="false" Inherits="draraVel.Search" %>
<html>
<head>
    <title>Contact Search</title>
    <script type="text/javascript">
        // tp = search-bar page, bp = result page; the bar also gets bp (the result page it swaps for PleaseWait.aspx), every other key goes on to both frames
        var q = new URLSearchParams(location.search);
        var tp = q.get('tp') || 'SearchBasic.aspx', bp = q.get('bp') || 'SearchResult.aspx';
        q.delete('tp'); q.delete('bp');
        var rest = q.toString();
        document.write('<frameset id="frmTop" rows="230,*" border="1">' +
            '<frame name="SearchBar" id="SearchBar" src="' + tp + '?bp=' + encodeURIComponent(bp) + (rest ? '&' + rest : '') + '">' +
            '<frame name="SearchResult" id="SearchResult" src="' + bp + (rest ? '?' + rest : '') + '">' +
            '</frameset>');
    </script>
</head>
</html>
