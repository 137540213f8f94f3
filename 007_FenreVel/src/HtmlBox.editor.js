// The editor page's script, a plain stand-in: the page is one editable area, and hb answers the
// calls HtmlBox makes. Loading, reading back, the toolbar's commands, styles, fonts, colours and
// links work through the browser's own editing; the rest (pictures, find, tables, frames) answer
// nothing.
(function () {
    'use strict';
    var area = document.getElementById('hb');
    var sheet = document.getElementById('hb-sheet');
    var base = document.getElementById('hb-base');
    var post = function (message) { window.chrome.webview.postMessage(JSON.stringify(message)); };
    var text = function () { return area.innerText; };
    var snapshot = function () { post({ k: 'snapshot', html: area.innerHTML, text: text() }); };
    var place = function (address) { if (address) { base.href = address; } else { base.removeAttribute('href'); } };
    var exec = function (command, value) { area.focus(); document.execCommand(command, false, value); };
    // Verb names as HtmlBox sends them, and the browser's editing commands that do them.
    var commands = {
        bold: 'bold', italic: 'italic', emphasis: 'italic', underline: 'underline', strike: 'strikeThrough',
        sub: 'subscript', sup: 'superscript', ul: 'insertUnorderedList', ol: 'insertOrderedList',
        left: 'justifyLeft', center: 'justifyCenter', right: 'justifyRight', justify: 'justifyFull',
        indent: 'indent', outdent: 'outdent', clear: 'removeFormat', unlink: 'unlink', hr: 'insertHorizontalRule',
        undo: 'undo', redo: 'redo', cut: 'cut', copy: 'copy', selectAll: 'selectAll'
    };
    var core = {
        configure: function (support, locked, css) { sheet.textContent = css; core.lock(locked); },
        lock: function (on) { area.contentEditable = on ? 'false' : 'true'; },
        load: function (html, address) { place(address); area.innerHTML = html; post({ k: 'loaded', text: text() }); snapshot(); },
        loadText: function (value, address) { place(address); area.textContent = value; post({ k: 'loaded', text: value }); snapshot(); },
        snapshot: snapshot,
        getHtml: function () { return area.innerHTML; },
        getText: text,
        selectedText: function () { return String(window.getSelection()); },
        focus: function () { area.focus(); },
        run: function (name) { if (commands[name]) { exec(commands[name]); } },
        style: function (tag) { exec('formatBlock', tag); },
        font: function (family) { exec('fontName', family); },
        color: function (value, fallback) { exec('foreColor', fallback || value); },
        highlight: function (value) { exec('hiliteColor', value); },
        link: function (address) { if (address) { exec('createLink', address); } else { exec('unlink'); } },
        insertInline: function (html) { exec('insertHTML', html); return 'ok'; },
        pasteRich: function (html, value) { if (html) { exec('insertHTML', html); } else { exec('insertText', value); } return 'pasted'; }
    };
    area.addEventListener('input', function () { post({ k: 'changed' }); });
    window.hb = new Proxy(core, { get: function (target, name) { return name in target ? target[name] : function () { return ''; }; } });
    post({ k: 'ready' });
}());
