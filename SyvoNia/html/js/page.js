// Posts forms and controls to the page's own URL (x-www-form-urlencoded) and applies the reply:
// a JSON array of [key, value] pairs (PAGE_newpage, PAGE_refresh, PAGE_pop*message, or a div id).
(function () {
    function message(text) {
        var m = document.getElementById('message');
        if (m) { m.textContent = text; } else { alert(text); }
    }

    // returns true when the reply moved or reloaded the page
    function apply(text) {
        var moved = false;
        if (!text) { return moved; }
        var data;
        try { data = JSON.parse(text); } catch (e) { message(text); return moved; }
        if (!Array.isArray(data)) { message(String(text)); return moved; }
        var pairs = [];
        if (data.length > 0 && Array.isArray(data[0])) {
            pairs = data;
        } else {
            for (var i = 0; i + 1 < data.length; i += 2) { pairs.push([data[i], data[i + 1]]); }
        }
        pairs.forEach(function (p) {
            var key = String(p[0]);
            var value = (p[1] === null || p[1] === undefined) ? '' : String(p[1]);
            var k = key.toLowerCase();
            if (k === 'page_newpage') {
                location.href = value;
                moved = true;
            } else if (k === 'page_refresh') {
                location.reload();
                moved = true;
            } else if (k === 'page_popmessage' || k === 'page_popwarningmessage' || k === 'page_popsuccessmessage') {
                message(value);
            } else if (k.indexOf('page_') === 0 || k.indexOf('prop_') === 0) {
                // other page commands (tooltips, data...) need nothing here
            } else {
                var el = document.getElementById(key);
                // jQuery runs the scripts of the widgets in the new content
                if (el) { if (window.jQuery) { jQuery(el).html(value); } else { el.innerHTML = value; } }
            }
        });
        return moved;
    }

    // the server keeps each browser tab's device list under the "sessionlocal" header it posts with
    var session = sessionStorage.getItem('sessionlocal');
    if (!session) { session = String(Date.now()) + String(Math.random()).substring(2, 8); sessionStorage.setItem('sessionlocal', session); }

    function post(data, url, reload) {
        var x = new XMLHttpRequest();
        x.open('POST', url || location.pathname);
        x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
        x.setRequestHeader('sessionlocal', session);
        x.onload = function () { if (!apply(x.responseText) && reload) { location.reload(); } };
        x.send(data);
    }

    // hsPost("action=x&ref=1") or hsPost({action: "x"}), optional url (defaults to this page)
    window.hsPost = function (fields, url) {
        post(typeof fields === 'string' ? fields : new URLSearchParams(fields).toString(), url);
    };

    // commonAjaxPost("a=1&b=2", "PageName"): what the widgets built by the server's page builders post with; the
    // reply is the same [key, value] list. The widgets of event triggers and actions name the page "Events": their
    // posts go to the event page's handler, with the fields of the form around them.
    window.commonAjaxPost = function (postData, page) {
        post(postData, page.toLowerCase() === 'events' ? '/event.html' : '/' + page);
    };

    // colour controls and popup controls written by the server's control markup
    window.ShowColorPicker = function (ref, ccindex) {
        var c = prompt('Colour (RRGGBB)', '');
        if (c) { hsPost({ action: 'control', ref: ref, ccindex: ccindex, color: c }); }
    };
    window.update_devicecontrol = function (ref) {
        var el = document.getElementById('devicecontrol_' + ref);
        if (el) { el.hidden = !el.hidden; }
    };

    // every form posts through here unless it has data-native (file uploads, plain GET forms)
    document.addEventListener('submit', function (e) {
        var f = e.target;
        if (f.hasAttribute('data-native')) { return; }
        e.preventDefault();
        var fd = new FormData(f);
        var params = new URLSearchParams();
        fd.forEach(function (v, k) { if (typeof v === 'string') { params.append(k, v); } });
        if (e.submitter && e.submitter.name) { params.append(e.submitter.name, e.submitter.value); }
        post(params.toString(), f.getAttribute('action'), f.hasAttribute('data-reload'));
    });

    // elements with data-post="action=x&..." (data-url, data-confirm, data-reload optional);
    // selects/inputs add their own name=value
    // server control markup: elements with action='control' ref= ccindex= value=
    function controlFields(el) {
        var p = new URLSearchParams();
        p.append('action', el.getAttribute('action'));
        ['ref', 'ccindex'].forEach(function (a) { if (el.hasAttribute(a)) { p.append(a, el.getAttribute(a)); } });
        if (el.type === 'range') {
            p.append('type', 'range');
            p.append('new_value', el.value);
        } else if (el.getAttribute('value') !== null) {
            p.append('value', el.getAttribute('value'));
        }
        var box = el.parentNode ? el.parentNode.querySelector('[name=textvalue]') : null;
        if (box) { p.append('textvalue', box.value); }
        return p.toString();
    }

    document.addEventListener('click', function (e) {
        var el = e.target.closest('[data-post], button[action], a[action]');
        if (!el || el.tagName === 'SELECT' || el.tagName === 'INPUT') { return; }
        if (el.hasAttribute('data-confirm') && !confirm(el.getAttribute('data-confirm'))) { return; }
        e.preventDefault();
        if (el.hasAttribute('data-post')) {
            post(el.getAttribute('data-post'), el.getAttribute('data-url'), el.hasAttribute('data-reload'));
        } else {
            post(controlFields(el));
        }
    });

    document.addEventListener('change', function (e) {
        var el = e.target;
        if (el.hasAttribute('data-post') && (el.tagName === 'SELECT' || el.tagName === 'INPUT')) {
            var p = el.getAttribute('data-post');
            var v = (el.type === 'checkbox') ? (el.checked ? 'true' : 'false') : el.value;
            post(p + '&' + encodeURIComponent(el.name || 'value') + '=' + encodeURIComponent(v), el.getAttribute('data-url'));
        } else if (el.tagName === 'INPUT' && el.getAttribute('action') === 'control') {
            post(controlFields(el));
        }
    });

    // <body data-poll="action=...&..." data-poll-ms="3000" [data-poll-url]> posts that every few seconds
    window.addEventListener('load', function () {
        var b = document.body;
        if (b && b.hasAttribute('data-poll')) {
            setInterval(function () { post(b.getAttribute('data-poll'), b.getAttribute('data-poll-url')); }, parseInt(b.getAttribute('data-poll-ms') || '3000', 10));
        }
    });
})();

// Plug-in (Jui) pages: juiSave posts the views inside container as JSON to plugwrapper.html
// (buttonId, plugid, devRef, changes[{Id, Value, PageId}]); a device page's plug-in tab Save
// button (.jui-button-save with plugin= and devref=) posts the views of its tab.
(function () {
    window.juiSave = function (buttonId, plugid, devRef, container) {
        var data = { buttonId: buttonId, plugid: plugid, devRef: devRef, changes: [] };
        container.querySelectorAll('input.jui-view, select.jui-view, textarea.jui-view').forEach(function (el) {
            var v = (el.type === 'checkbox') ? (el.checked ? 'true' : 'false') : el.value;
            data.changes.push({ Id: el.id, Value: v, PageId: el.getAttribute('data-page') || '' });
        });
        var x = new XMLHttpRequest();
        x.open('POST', '/plugwrapper.html');
        x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
        x.onload = function () { var m = document.getElementById('message'); if (m) { m.textContent = x.responseText || 'Saved'; } };
        x.send(JSON.stringify(data));
    };
    document.addEventListener('click', function (e) {
        var b = e.target.closest('.jui-button-save');
        if (b) { juiSave(b.id, b.getAttribute('plugin'), parseInt(b.getAttribute('devref'), 10), b.closest('[id^="plugintabhtml_"]') || document); }
    });
})();
