// Client script of MyDataPager: page links call MyDataPagerSelectPage, ellipses call showPager.
// Each pager writes the globals <id>$pagerPageCount, <id>$tooltipsArr and <id>$callJS, and a
// hidden input with id hdn<id> whose posted value the server reads in LoadPostData.

var MyDataPagerID = null;

function MyDataPagerSelectPage(id, page) {
    page = String(page).replace(/^\s+|\s+$/g, '');
    // An empty or non-numeric go-to box changes nothing.
    if (!/^\d+$/.test(page)) return;
    var callJS = window[id + '$callJS'];
    if (callJS && typeof window[callJS] === 'function') {
        window[callJS](parseInt(page, 10));
        return;
    }
    var hdn = document.getElementById('hdn' + id);
    hdn.value = page;
    hdn.form.submit();
}

// Opens the go-to-page layer beside the clicked ellipsis; a second click closes it.
function showPager(anchor) {
    if (anchor.pagerLayer) {
        anchor.pagerLayer.parentNode.removeChild(anchor.pagerLayer);
        anchor.pagerLayer = null;
        return;
    }
    var id = MyDataPagerID;
    var count = window[id + '$pagerPageCount'];
    var tips = window[id + '$tooltipsArr'] || [];
    var html = [];
    for (var i = 1; i <= count; i++) {
        // The tooltips arrive HTML-encoded, so they go into the markup as they are.
        html.push('<a href="#" class="pagerLink_' + id + '" title="' + (tips[i - 1] || '') + '" data-page="' + i + '">' +
            '<span class="pagerPageNo_' + id + '">' + i + '</span></a> ');
    }
    var layer = document.createElement('div');
    layer.className = 'pagerLayer_' + id;
    layer.style.cssText = 'position:absolute;z-index:1000;max-width:320px;max-height:200px;overflow:auto;' +
        'padding:4px;line-height:2;background-color:#fff;border:1px solid #999;';
    layer.innerHTML = html.join('');
    var rect = anchor.getBoundingClientRect();
    layer.style.left = (rect.left + window.pageXOffset) + 'px';
    layer.style.top = (rect.bottom + window.pageYOffset) + 'px';
    layer.onclick = function (e) {
        var a = (e || window.event).target;
        while (a && a !== layer && !a.getAttribute('data-page')) a = a.parentNode;
        if (a && a !== layer) {
            anchor.pagerLayer = null;
            layer.parentNode.removeChild(layer);
            MyDataPagerSelectPage(id, a.getAttribute('data-page'));
        }
        return false;
    };
    document.body.appendChild(layer);
    anchor.pagerLayer = layer;
}
