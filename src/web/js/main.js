// Phone remote: every command goes to /dofunc?f=..., and menus are HTML tables from the program.
function doFunc(f, done) {
    $.get('/dofunc', { f: f }, function (r) {
        if (done) done(r);
        refresh();
    });
}

function getMenu(name) {
    doFunc('menu_' + name, function (r) {
        if (r == 'goHome') getMenu('main');
        else if (r != 'OK' && r != 'goList') $('#menu').html(r);
    });
}

// "back" answers the name of the menu one level up.
function back() {
    $.get('/dofunc', { f: 'back' }, function (r) { getMenu(r); });
}

function search() {
    doFunc('search_' + $('#txtSearch').val(), function (r) { $('#menu').html(r); });
}

function sendUrl() {
    doFunc('url_' + $('#txtUrl').val());
    $('#txtUrl').val('');
}

function refresh() {
    $.get('/dofunc', { f: 'status' }, function (r) {
        var s = r.split('|');
        $('#status').text(s[0] + '  ' + s[1] + '  模式 ' + s[2] + '  音調 ' + s[3] + '  音量 ' + s[4]);
    });
    $.get('/dofunc', { f: 'playlist' }, function (r) { $('#playlist').html(r); });
}

$(function () {
    getMenu('main');
    setInterval(refresh, 3000);
});
