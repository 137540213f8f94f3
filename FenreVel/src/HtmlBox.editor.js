// The editor page's script. HtmlBox inlines it into HtmlBox.shell.html, whose frame #doc holds the
// page being edited as a whole document (its head with title, metas and style sheet, and its
// body); the frame runs none of the page's own scripts. hb answers every call HtmlBox makes, and
// the script tells HtmlBox what happens in the page through messages ({k: 'ready'}, 'loaded',
// 'snapshot', 'changed', 'mounted', 'state', 'key', 'link', 'rightclick', 'placed', 'scope',
// 'dropped', 'pictureDragged', 'alignNotFloated', 'pasterich', 'pasted', 'refused').
(function () {
    'use strict';
    var frame = document.getElementById('doc');
    var dropMark = document.getElementById('hb-mark');
    var doc = frame.contentDocument;
    var win = frame.contentWindow;
    var post = function (message) { window.chrome.webview.postMessage(JSON.stringify(message)); };
    var each = function (list, work) { Array.prototype.forEach.call(list, work); };
    // What HtmlBox has set: the kind of text, the lock, the sheet a page without its own gets, and
    // the rest of its settings.
    var support = 'formatted', locked = false, standardCss = '', frameHtml = '', doctype = '';
    var tables = true, tableOnly = false, linksFiles = false, unclassedCenter = false, rightClickWrites = false;
    var entities = false, width = 0, scope = 'paragraph', palette = [], roots = ['', ''];
    // The element of the last right click, the spot on the ground it was at (or a drop's), the
    // last thing placed, the picture generation and the scope questions waiting for an answer.
    var context = null, spot = null, placed = null, generation = 0, asked = 0, waiting = {}, pending = 0;
    var blockTags = 'p,h1,h2,h3,h4,h5,h6,blockquote,aside,pre,li,ul,ol,table,td,th,caption,figure,details,summary,div';
    var styleTags = /^(A|ASIDE|B|BLOCKQUOTE|CAPTION|CODE|DETAILS|EM|FIGCAPTION|FIGURE|H[1-6]|HR|I|IMG|LI|MARK|OL|P|PRE|S|SMALL|STRONG|SUMMARY|TABLE|TD|TH|U|UL)$/;
    var textBlocks = /^(ADDRESS|ARTICLE|ASIDE|BLOCKQUOTE|CAPTION|DD|DIV|DL|DT|FIELDSET|FIGCAPTION|FIGURE|FOOTER|FORM|H[1-6]|HEADER|HR|LI|MAIN|NAV|OL|P|PRE|SECTION|TABLE|TD|TH|TR|UL)$/;
    var pageBlocks = /^(P|H[1-6]|UL|OL|BLOCKQUOTE|PRE|TABLE|HR|DIV|SECTION|ARTICLE|ASIDE|HEADER|FOOTER|NAV|MAIN|FIGURE|FORM|FIELDSET|DL|ADDRESS|DETAILS|SCRIPT|STYLE|TEMPLATE|NOSCRIPT|LINK|META)$/;
    var mediaTags = /^(IMG|VIDEO|AUDIO|PICTURE|IFRAME|SVG)$/i;
    var sides = ['Left', 'Center', 'Right'];

    doc.open();
    doc.write('<!DOCTYPE html><html><head></head><body></body></html>');
    doc.close();

    // The editable area: the frame's root when HtmlBox frames the page, else the body.
    var root = function () { return (frameHtml && doc.querySelector('[data-hb-root]')) || doc.body; };
    var inside = function (node) { return !!node && root().contains(node); };
    var element = function (node) { return node.nodeType === 1 ? node : node.parentNode; };
    var text = function () { return root().innerText; };
    var escaped = function (value) { return value.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/>/g, '&gt;').replace(/\u00a0/g, '&nbsp;'); };
    var fragment = function (html) { var holder = doc.createElement('template'); holder.innerHTML = html; return holder.content; };
    var source = function (img) { return img.getAttribute('data-hb-src') || img.getAttribute('src') || ''; };
    var pictures = function () { return Array.prototype.slice.call(root().querySelectorAll('img')); };
    var selectorOf = function (node) {
        var classes = (node.getAttribute('class') || '').trim();
        return node.nodeName.toLowerCase() + (classes ? '.' + classes.split(/\s+/).join('.') : '');
    };
    var select = function (range) { var selection = win.getSelection(); selection.removeAllRanges(); selection.addRange(range); };
    var selected = function () {
        var selection = win.getSelection();
        return selection.rangeCount && inside(selection.getRangeAt(0).commonAncestorContainer) ? selection.getRangeAt(0) : null;
    };
    var caretAfter = function (node) { var range = doc.createRange(); range.setStartAfter(node); select(range); };
    var caretInto = function (node) {
        var range = doc.createRange();
        range.setStart(node.querySelector('p,li,td,th') || node, 0);
        select(range);
        root().focus();
    };
    // The child of the editable area that holds node, or null for the area itself.
    var topOf = function (node) {
        var area = root();
        if (!inside(node) || node === area) { return null; }
        while (node.parentNode !== area) { node = node.parentNode; }
        return node;
    };
    var focus = function () { win.focus(); root().focus(); };
    var exec = function (command, value) { focus(); doc.execCommand(command, false, value); };

    // The page as it is written down: without the editor's own additions (marked data-hb-own),
    // with the sources that reloads changed put back, and only the framed root's content as its body.
    var written = function () {
        var copy = doc.documentElement.cloneNode(true);
        each(copy.querySelectorAll('[data-hb-own]'), function (node) { node.remove(); });
        each(copy.querySelectorAll('[data-hb-src]'), function (node) {
            node.setAttribute('src', node.getAttribute('data-hb-src'));
            node.removeAttribute('data-hb-src');
        });
        var body = copy.querySelector('body'), framed = frameHtml && copy.querySelector('[data-hb-root]');
        if (framed) { body.innerHTML = framed.innerHTML; } else { body.removeAttribute('contenteditable'); }
        var html = (doctype ? '<!DOCTYPE ' + doctype + '>\n' : '') + copy.outerHTML;
        if (entities) { html = entitled(html); }
        return width > 0 ? wrapped(html, width) : html;
    };
    // Characters beyond ASCII as numeric entities, outside style and script.
    var entitled = function (html) {
        return html.split(/(<(?:style|script)\b[\s\S]*?<\/(?:style|script)>)/i).map(function (part, at) {
            return at % 2 ? part : part.replace(/[^\x00-\x7f]/gu, function (one) { return '&#' + one.codePointAt(0) + ';'; });
        }).join('');
    };
    // Lines longer than the width broken at spaces outside tags; pre, script, style and textarea
    // lines are left as they are.
    var wrapped = function (html, most) {
        var raw = false;
        return html.split('\n').map(function (line) {
            var tags = line.match(/<\/?(pre|script|style|textarea)\b/gi), keep = raw || !!tags;
            if (tags) { raw = tags[tags.length - 1][1] !== '/'; }
            return keep ? line : fitted(line, most);
        }).join('\n');
    };
    var fitted = function (line, most) {
        var out = '', start = 0, cut = -1, tag = false, quote = '';
        for (var at = 0; at < line.length; at++) {
            var one = line[at];
            if (quote) {
                if (one === quote) { quote = ''; }
            } else if (tag) {
                if (one === '"' || one === "'") { quote = one; } else if (one === '>') { tag = false; }
            } else if (one === '<') {
                tag = true;
            } else if (one === ' ') {
                cut = at;
            }
            if (at - start >= most && cut > start) { out += line.slice(start, cut) + '\n'; start = cut + 1; }
        }
        return out + line.slice(start);
    };
    var snapshot = function () { post({ k: 'snapshot', html: written(), text: text() }); };
    // A change the page made: HtmlBox hears of it at once, and of the new content soon after.
    var changed = function () { post({ k: 'changed' }); clearTimeout(pending); pending = setTimeout(snapshot, 300); };

    // The page's own style sheet: its first style element that is not the editor's or an extra.
    var ownSheet = function (make) {
        var sheet = doc.head.querySelector('style:not([data-hb-own]):not([data-hb-extra])');
        var standard = doc.head.querySelector('style[data-hb-own="standard"]');
        if (!sheet && make) {
            sheet = doc.head.appendChild(doc.createElement('style'));
            sheet.textContent = standard ? standard.textContent : '';
        }
        if (sheet && standard) { standard.remove(); }
        return sheet;
    };
    var sheetText = function () {
        var sheet = ownSheet(false), standard = doc.head.querySelector('style[data-hb-own="standard"]');
        return sheet ? sheet.textContent : standard ? standard.textContent : '';
    };
    // The top-level rules of a sheet's text: each one's selector and where its body starts and ends.
    var rules = function (css) {
        var found = [], depth = 0, from = 0, open = 0;
        for (var at = 0; at < css.length; at++) {
            if (css.substr(at, 2) === '/*') { at = css.indexOf('*/', at + 2); if (at < 0) { break; } at++; continue; }
            if (css[at] === '"' || css[at] === "'") { at = css.indexOf(css[at], at + 1); if (at < 0) { break; } continue; }
            if (css[at] === '{') {
                if (depth++ === 0) { open = at; }
            } else if (css[at] === '}' && --depth === 0) {
                found.push({ selector: css.slice(from, open).replace(/\/\*[\s\S]*?\*\//g, ''), open: open, close: at });
                from = at + 1;
            } else if (css[at] === ';' && depth === 0) {
                from = at + 1;
            }
        }
        return found;
    };
    var tidy = function (selector) { return selector.replace(/\s+/g, ' ').replace(/\s*([>+~,])\s*/g, '$1').trim(); };
    var ruleOf = function (css, selector) { return rules(css).filter(function (rule) { return tidy(rule.selector) === tidy(selector); }).pop(); };
    // The declarations of a rule's body, as written, each name once (the last one written wins).
    var declarations = function (body) {
        var found = {};
        body.replace(/\/\*[\s\S]*?\*\//g, '').split(/;(?![^(]*\))/).forEach(function (one) {
            var colon = one.indexOf(':');
            if (colon > 0) { found[one.slice(0, colon).trim().toLowerCase()] = one.slice(colon + 1).trim(); }
        });
        return found;
    };
    var ruleDeclarations = function (selector) {
        var css = sheetText(), rule = ruleOf(css, selector);
        return rule ? declarations(css.slice(rule.open + 1, rule.close)) : {};
    };
    // Writes properties into the rule for selector in the page's own sheet (null removes one).
    var setRule = function (selector, properties) {
        var sheet = ownSheet(true), css = sheet.textContent, rule = ruleOf(css, selector);
        var kept = rule ? declarations(css.slice(rule.open + 1, rule.close)) : {};
        Object.keys(properties).forEach(function (name) {
            delete kept[name];
            if (properties[name] !== null) { kept[name] = properties[name]; }
        });
        var body = Object.keys(kept).map(function (name) { return '  ' + name + ': ' + kept[name] + ';'; }).join('\n');
        if (rule) {
            sheet.textContent = css.slice(0, rule.open + 1) + '\n' + body + '\n' + css.slice(rule.close);
        } else {
            sheet.textContent = css.replace(/\s*$/, '') + '\n' + selector + ' {\n' + body + '\n}\n';
        }
    };

    // The text of the editable area as find reads it (runs of spaces as one, a line break between
    // blocks), with the place in the page of each of its characters.
    var textMap = function () {
        var chars = [], at = [], pre = 0;
        var add = function (one, node, offset) { chars.push(one); at.push([node, offset]); };
        var last = function () { return chars.length ? chars[chars.length - 1] : '\n'; };
        var walk = function (node) {
            if (node.nodeType === 3) {
                for (var i = 0; i < node.data.length; i++) {
                    if (pre || !/[ \t\n\r\f]/.test(node.data[i])) {
                        add(node.data[i], node, i);
                    } else if (last() !== ' ' && last() !== '\n') {
                        add(' ', node, i);
                    }
                }
            } else if (node.nodeName === 'BR') {
                add('\n', node.parentNode, Array.prototype.indexOf.call(node.parentNode.childNodes, node));
            } else if (node.nodeType === 1 && !/^(SCRIPT|STYLE|TEMPLATE|NOSCRIPT)$/.test(node.nodeName)) {
                var block = textBlocks.test(node.nodeName);
                if (block && last() !== '\n') { add('\n', node, 0); }
                if (node.nodeName === 'PRE') { pre++; }
                each(node.childNodes, walk);
                if (node.nodeName === 'PRE') { pre--; }
                if (block && last() !== '\n') { add('\n', node, node.childNodes.length); }
            }
        };
        each(root().childNodes, walk);
        return { text: chars.join(''), at: at };
    };
    var point = function (map, index) {
        if (index < map.at.length) { return map.at[index]; }
        if (!map.at.length) { return [root(), root().childNodes.length]; }
        var end = map.at[map.at.length - 1];
        return end[0].nodeType === 3 ? [end[0], end[1] + 1] : end;
    };
    var stretch = function (map, start, end) {
        var range = doc.createRange(), from = point(map, start), to = point(map, Math.max(start, end));
        range.setStart(from[0], from[1]);
        range.setEnd(to[0], to[1]);
        return range;
    };
    var indexOf = function (map, node, offset) {
        var probe = doc.createRange();
        probe.setStart(node, offset);
        for (var i = 0; i < map.at.length; i++) { if (probe.comparePoint(map.at[i][0], map.at[i][1]) >= 0) { return i; } }
        return map.at.length;
    };
    var replaced = function (start, end, value) {
        select(stretch(textMap(), start, end));
        exec('insertText', value);
    };

    // Wraps each piece of text the selection holds in an element made by make, and selects them.
    var wrap = function (make) {
        var range = selected();
        if (!range || range.collapsed) { return false; }
        var texts = [], walker = doc.createTreeWalker(root(), NodeFilter.SHOW_TEXT), first = null, last = null;
        while (walker.nextNode()) {
            if (range.intersectsNode(walker.currentNode) && /\S/.test(walker.currentNode.data)) { texts.push(walker.currentNode); }
        }
        texts.map(function (node) {
            return [node, node === range.startContainer ? range.startOffset : 0, node === range.endContainer ? range.endOffset : node.length];
        }).forEach(function (piece) {
            var node = piece[0];
            if (piece[1] >= piece[2]) { return; }
            if (piece[2] < node.length) { node.splitText(piece[2]); }
            if (piece[1] > 0) { node = node.splitText(piece[1]); }
            var outer = make();
            node.parentNode.insertBefore(outer, node);
            outer.appendChild(node);
            first = first || outer;
            last = outer;
        });
        if (first) {
            range = doc.createRange();
            range.setStartBefore(first);
            range.setEndAfter(last);
            select(range);
            changed();
        }
        return !!first;
    };
    var styled = function (name, value) { wrap(function () { var span = doc.createElement('span'); span.style.setProperty(name, value); return span; }); };
    var unwrap = function (node) { while (node.firstChild) { node.parentNode.insertBefore(node.firstChild, node); } node.remove(); };
    // Takes a property off the inline styles the selection reaches (and marks, for a background).
    var unstyled = function (name) {
        var range = selected();
        if (!range) { return; }
        each(root().querySelectorAll('[style],font,mark'), function (node) {
            if (!range.intersectsNode(node)) { return; }
            if (node.nodeName === 'MARK' && name === 'background-color') { unwrap(node); return; }
            if (node.nodeName === 'FONT' && name === 'color') { node.removeAttribute('color'); }
            node.style.removeProperty(name);
            if (node.getAttribute('style') === '') { node.removeAttribute('style'); }
            if (/^(SPAN|FONT)$/.test(node.nodeName) && !node.attributes.length) { unwrap(node); }
        });
        changed();
    };

    // The innermost blocks the selection reaches.
    var blocks = function () {
        var range = selected();
        if (!range) { return []; }
        var all = Array.prototype.filter.call(root().querySelectorAll(blockTags), function (node) { return range.intersectsNode(node); });
        return all.filter(function (node) { return !all.some(function (other) { return other !== node && node.contains(other); }); });
    };
    // Alignment reaches the paragraph (inline) or its style (a rule), as the scope says; 'ask'
    // asks HtmlBox first.
    var aligned = function (side, command) {
        var reached = blocks(), range = selected() && selected().cloneRange();
        var names = reached.map(selectorOf).filter(function (name, at, all) { return all.indexOf(name) === at; });
        var apply = function (how) {
            if (how === 'all') {
                names.forEach(function (name) { setRule(name, { 'text-align': side }); });
                reached.forEach(function (node) {
                    node.style.removeProperty('text-align');
                    if (node.getAttribute('style') === '') { node.removeAttribute('style'); }
                });
                changed();
            } else if (how === 'this') {
                if (range) { select(range); }
                exec(command);
            }
        };
        if (scope === 'paragraph' || !reached.length) {
            apply('this');
        } else if (scope === 'all') {
            apply('all');
        } else {
            asked++;
            waiting[asked] = apply;
            post({ k: 'scope', id: String(asked), names: names, count: reached.length });
        }
    };
    // A picture of the selection, else the block at the caret, floats to a side (or stops floating).
    var flowed = function (side) {
        var range = selected();
        if (!range) { return; }
        var target = range.collapsed ? null : pictures().filter(function (img) { return range.intersectsNode(img); })[0];
        target = target || blocks()[0] || topOf(range.startContainer);
        if (!target || target.nodeType !== 1) { return; }
        target.style.cssFloat = target.style.cssFloat === side ? '' : side;
        if (target.getAttribute('style') === '') { target.removeAttribute('style'); }
        changed();
    };

    // Tables: the cell at the caret (or of the last right click), and what the table verbs do to it.
    var cellHere = function () {
        var range = selected(), node = range ? element(range.startContainer) : context;
        var cell = node && node.closest('td,th');
        return tables && cell && inside(cell) ? cell : null;
    };
    var columnOf = function (cell) {
        var at = cell.cellIndex;
        return Array.prototype.map.call(cell.closest('table').rows, function (row) { return row.cells[Math.min(at, row.cells.length - 1)]; }).filter(Boolean);
    };
    var heading = function (cells) { return cells.length > 0 && cells.every(function (cell) { return cell.nodeName === 'TH'; }); };
    var toggled = function (cells) { var on = heading(cells); cells.forEach(function (one) { renamed(one, on ? 'td' : 'th'); }); };
    var emptyCell = function (name) { var cell = doc.createElement(name); cell.innerHTML = '<br>'; return cell; };
    var renamed = function (cell, name) {
        var made = doc.createElement(name);
        each(cell.attributes, function (attribute) { made.setAttribute(attribute.name, attribute.value); });
        while (cell.firstChild) { made.appendChild(cell.firstChild); }
        cell.replaceWith(made);
    };
    var tableVerbs = {
        insertRowAbove: function (cell) { rowAdded(cell, false); },
        insertRowBelow: function (cell) { rowAdded(cell, true); },
        insertColumnLeft: function (cell) { columnAdded(cell, false); },
        insertColumnRight: function (cell) { columnAdded(cell, true); },
        deleteRow: function (cell) { var table = cell.closest('table'); if (table.rows.length > 1 || !tableOnly) { cell.parentNode.remove(); } },
        deleteColumn: function (cell) { if (cell.parentNode.cells.length > 1 || !tableOnly) { columnOf(cell).forEach(function (one) { one.remove(); }); } },
        headingRow: function (cell) { toggled(Array.prototype.slice.call(cell.parentNode.cells)); },
        headingColumn: function (cell) { toggled(columnOf(cell)); },
        deleteTable: function (cell) { if (!tableOnly) { cell.closest('table').remove(); } }
    };
    var rowAdded = function (cell, below) {
        var row = cell.parentNode, made = doc.createElement('tr'), headingRow = heading(Array.prototype.slice.call(row.cells));
        each(row.cells, function (one) { made.appendChild(emptyCell(one.nodeName === 'TH' && !headingRow ? 'th' : 'td')); });
        row.parentNode.insertBefore(made, below ? row.nextSibling : row);
    };
    var columnAdded = function (cell, right) {
        columnOf(cell).forEach(function (one) {
            var made = emptyCell(one.nodeName === 'TH' && heading(Array.prototype.slice.call(one.parentNode.cells)) ? 'th' : 'td');
            one.parentNode.insertBefore(made, right ? one.nextSibling : one);
        });
    };
    // Empty tables and rows go with their last cell.
    var tidyTable = function (table) {
        each(Array.prototype.slice.call(table.rows), function (row) { if (!row.cells.length) { row.remove(); } });
        if (!table.rows.length) { table.remove(); }
    };

    // Pictures: the one of the last right click, else the one in the selection; and its alignment class.
    var picture = function () {
        var img = context && context.isConnected && context.closest('img');
        if (img && inside(img)) { return img; }
        var range = selected();
        return range ? pictures().filter(function (one) { return range.intersectsNode(one); })[0] || null : null;
    };
    var alignOf = function (img) { return sides.filter(function (side) { return img.classList.contains(side); })[0] || (unclassedCenter ? 'Center' : ''); };
    var setAlign = function (img, side) {
        sides.forEach(function (one) { img.classList.remove(one); });
        if (side && !(side === 'Center' && unclassedCenter)) { img.classList.add(side); }
        if (!img.classList.length) { img.removeAttribute('class'); }
        if ((side === 'Left' || side === 'Right') && win.getComputedStyle(img).cssFloat === 'none') { post({ k: 'alignNotFloated', side: side }); }
    };
    // A file's name renamed in an address written relative to the page; null when it names another.
    var renamedIn = function (address, oldName, newName) {
        if (!address || /^([a-z][a-z0-9+.-]*:|\/\/)/i.test(address)) { return null; }
        var rest = address.match(/[?#][\s\S]*$/), path = rest ? address.slice(0, rest.index) : address;
        var cut = path.lastIndexOf('/') + 1, name = path.slice(cut), read;
        try { read = decodeURIComponent(name); } catch (e) { read = name; }
        if (read !== oldName) { return null; }
        return path.slice(0, cut) + (read === name ? newName : encodeURIComponent(newName)) + (rest ? rest[0] : '');
    };
    // Puts markup where HtmlBox says: at a point, after what was placed before, at the caret or at
    // the end; at a drop, as a block of its own.
    var place = function (id, html, x, y, following, atDrop) {
        var ok = false;
        try {
            var made = fragment(html), last = made.lastChild, range = null;
            if (x !== null) {
                range = doc.caretRangeFromPoint(x, y);
            } else if (following && placed && placed.isConnected) {
                range = doc.createRange();
                range.setStartAfter(placed);
            } else if (atDrop && spot) {
                range = doc.caretRangeFromPoint(spot.x, spot.y);
            }
            range = range && inside(range.startContainer) ? range : selected();
            if (!range) { range = doc.createRange(); range.selectNodeContents(root()); range.collapse(false); }
            var top = atDrop ? topOf(range.startContainer) : null;
            if (top) { top.parentNode.insertBefore(made, top.nextSibling); } else { range.insertNode(made); }
            placed = last;
            caretAfter(last);
            ok = true;
            changed();
        } catch (e) { ok = false; }
        post({ k: 'placed', id: id, ok: ok });
    };
    // A local file's path as a link of the site: relative to the page's folder, or from the site's root.
    var linked = function (address) {
        if (!linksFiles || !/^([a-z]:[\\/]|\\\\)/i.test(address)) { return address; }
        var path = address.replace(/\\/g, '/'), found = '';
        roots.forEach(function (folder, at) {
            var base = folder.replace(/\\/g, '/').replace(/\/?$/, '/');
            if (!found && folder && path.toLowerCase().indexOf(base.toLowerCase()) === 0) { found = (at ? '/' : '') + encodeURI(path.slice(base.length)); }
        });
        return found || 'file:///' + encodeURI(path);
    };
    // A computed look of an element the selector names, made for the moment when the page has none.
    var sample = function (selector) {
        var parent = root(), first = null;
        var fits = selector.trim().split(/\s+/).filter(function (part) { return part !== '>'; }).every(function (part) {
            var found = /^([a-z][a-z0-9]*)((?:\.[\w-]+)*)$/i.exec(part);
            if (!found) { return false; }
            var made = doc.createElement(found[1]);
            if (found[2]) { made.className = found[2].slice(1).split('.').join(' '); }
            parent = parent.appendChild(made);
            first = first || made;
            return true;
        });
        if (!fits && first) { first.remove(); }
        return fits ? parent : null;
    };
    // Exceptions are blocks that carry a look of their own (a style attribute) over their style's.
    var excepted = function (selector) {
        return Array.prototype.filter.call(root().querySelectorAll(blockTags), function (node) { return node.hasAttribute('style') && (!selector || node.matches(selector)); });
    };
    var points = function (value) { return Math.round((parseFloat(value) || 0) * 75) / 100; };
    var hex = function (value) {
        var found = /rgba?\((\d+),\s*(\d+),\s*(\d+)(?:,\s*([\d.]+))?\)/.exec(value || '');
        if (!found || found[4] === '0') { return ''; }
        return '#' + [found[1], found[2], found[3]].map(function (one) { return ('0' + Number(one).toString(16)).slice(-2); }).join('');
    };
    // The format at the caret, which HtmlBox's toolbar shows.
    var state = function () {
        var range = selected();
        if (!range) { return; }
        var node = element(range.startContainer), look = win.getComputedStyle(node), is = function (command) { return doc.queryCommandState(command); };
        var block = node.closest('p,h1,h2,h3,h4,h5,h6,blockquote,aside,pre,li,table'), cell = node.closest('td,th'), link = node.closest('a[href]');
        var side = win.getComputedStyle(block || node).textAlign;
        post({ k: 'state', v: {
            bold: is('bold'), italic: is('italic'), emphasis: !!node.closest('em'), underline: is('underline'), strike: is('strikeThrough'),
            sub: is('subscript'), sup: is('superscript'), ul: is('insertUnorderedList'), ol: is('insertOrderedList'),
            block: block ? block.nodeName.toLowerCase() : '', cls: block ? block.getAttribute('class') || '' : '', cell: cell ? cell.nodeName.toLowerCase() : '',
            inline: node === block ? '' : node.nodeName.toLowerCase(), align: side === 'start' ? 'left' : side === 'end' ? 'right' : side,
            font: look.fontFamily, size: points(look.fontSize), color: hex(look.color), link: link ? link.getAttribute('href') : '',
            flow: block && block.style.cssFloat || '', collapsed: range.collapsed, canUndo: doc.queryCommandEnabled('undo'), canRedo: doc.queryCommandEnabled('redo')
        } });
    };
    var metaNamed = function (name) { return doc.head.querySelector('meta[name="' + CSS.escape(name) + '" i]'); };
    var percent = function (value) { return /%\s*$/.test(value || '') ? parseFloat(value) || 0 : 0; };

    var commands = {
        bold: 'bold', italic: 'italic', emphasis: 'italic', underline: 'underline', strike: 'strikeThrough',
        sub: 'subscript', sup: 'superscript', ul: 'insertUnorderedList', ol: 'insertOrderedList',
        indent: 'indent', outdent: 'outdent', clear: 'removeFormat', unlink: 'unlink', hr: 'insertHorizontalRule',
        undo: 'undo', redo: 'redo', cut: 'cut', copy: 'copy', selectAll: 'selectAll'
    };
    var alignments = { left: 'justifyLeft', center: 'justifyCenter', right: 'justifyRight', justify: 'justifyFull' };
    var editable = function () { root().contentEditable = locked ? 'false' : support === 'plain' ? 'plaintext-only' : 'true'; };
    // The editor's own pieces in the page's head: the base for its addresses, its own rules, and
    // the standard sheet when the page brings none of its own.
    var dress = function (address) {
        each(doc.head.querySelectorAll('[data-hb-own]:not([data-hb-own="standard"])'), function (node) { node.remove(); });
        if (address) {
            var base = doc.createElement('base');
            base.setAttribute('data-hb-own', '');
            base.href = address;
            doc.head.insertBefore(base, doc.head.firstChild);
        }
        var own = doc.head.appendChild(doc.createElement('style'));
        own.setAttribute('data-hb-own', '');
        own.textContent = '::highlight(hb-find) { background-color: #ffd54f; color: inherit; }\n' + (support === 'plain' ? 'body { white-space: pre-wrap; }\n' : '');
    };
    // The content goes into the frame's root when there is a frame, else it is the body.
    var framed = function (content) {
        doc.body.innerHTML = frameHtml || content;
        var area = frameHtml && doc.querySelector('[data-hb-root]');
        if (area) { area.innerHTML = content; }
    };
    var mount = function (address) {
        if (frameHtml) { framed(doc.body.innerHTML); }
        dress(address);
        if (!doc.head.querySelector('style:not([data-hb-own]), link[rel~="stylesheet"]')) {
            var standard = doc.head.appendChild(doc.createElement('style'));
            standard.setAttribute('data-hb-own', 'standard');
            standard.textContent = standardCss;
        }
        editable();
        context = null;
        spot = null;
        placed = null;
        post({ k: 'loaded', text: text() });
        snapshot();
        post({ k: 'mounted' });
    };

    var core = {
        configure: function (kind, lock, css) {
            support = kind;
            standardCss = css;
            var standard = doc.head.querySelector('style[data-hb-own="standard"]');
            if (standard) { standard.textContent = css; }
            var base = doc.head.querySelector('base[data-hb-own]');
            dress(base ? base.getAttribute('href') : '');
            core.lock(lock);
        },
        lock: function (on) { locked = on; editable(); },
        load: function (html, address) {
            var page = new DOMParser().parseFromString(html, 'text/html');
            doctype = page.doctype ? page.doctype.name : '';
            doc.replaceChild(doc.importNode(page.documentElement, true), doc.documentElement);
            mount(address);
        },
        loadText: function (value, address) {
            doctype = '';
            doc.replaceChild(doc.importNode(new DOMParser().parseFromString('', 'text/html').documentElement, true), doc.documentElement);
            if (support === 'plain') { doc.body.textContent = value; } else { doc.body.innerHTML = escaped(value).replace(/\r?\n/g, '<br>'); }
            mount(address);
        },
        snapshot: snapshot,
        getHtml: written,
        getText: text,
        selectedText: function () { return String(win.getSelection()); },
        focus: focus,
        frame: function (html) {
            var content = root().innerHTML;
            frameHtml = html;
            doc.body.removeAttribute('contenteditable');
            framed(content);
            editable();
        },
        setFrameText: function (name, value) {
            each(doc.body.querySelectorAll('[data-hb-text="' + CSS.escape(name) + '"]'), function (node) { node.textContent = value; });
        },
        tables: function (on) { tables = on; },
        tableOnly: function (on) { tableOnly = on; },
        linksFiles: function (on) { linksFiles = on; },
        fileRoots: function (document, site) { roots = [document, site]; },
        unclassedCenter: function (on) { unclassedCenter = on; },
        rightClickWrites: function (on) { rightClickWrites = on; },
        writing: function (withEntities, most) { entities = withEntities; width = most; },
        setScope: function (name) { scope = name; },
        answerScope: function (id, command, remember) {
            var apply = waiting[id];
            delete waiting[id];
            if (remember) { scope = command === 'all' ? 'all' : 'paragraph'; }
            if (apply) { apply(command); }
        },
        fixHighlights: function (json) { palette = json ? JSON.parse(json) : []; },
        run: function (name) {
            var cell = tableVerbs[name] ? cellHere() : null;
            if (commands[name]) {
                exec(commands[name]);
            } else if (alignments[name]) {
                aligned(name, alignments[name]);
            } else if (name === 'flowLeft' || name === 'flowRight') {
                flowed(name === 'flowLeft' ? 'left' : 'right');
            } else if (cell) {
                var table = cell.closest('table'), row = cell.parentNode.rowIndex, column = cell.cellIndex;
                tableVerbs[name](cell);
                tidyTable(table);
                var near = table.isConnected && table.rows[Math.min(row, table.rows.length - 1)];
                if (near && near.cells.length) { caretInto(near.cells[Math.min(column, near.cells.length - 1)]); }
                changed();
            }
        },
        style: function (tag, cls) {
            if (tag === 'table') {
                var block = blocks()[0];
                if (!block || block.closest('table')) { return; }
                var table = fragment('<table><tbody><tr><td></td></tr></tbody></table>').firstChild;
                if (cls) { table.className = cls; }
                while (block.firstChild) { table.querySelector('td').appendChild(block.firstChild); }
                block.replaceWith(table);
                caretInto(table);
                changed();
                return;
            }
            exec('formatBlock', tag);
            blocks().forEach(function (node) {
                if (node.nodeName.toLowerCase() !== tag) { return; }
                if (cls) { node.className = cls; } else { node.removeAttribute('class'); }
            });
            changed();
        },
        font: function (family) { styled('font-family', family); },
        size: function (value) { styled('font-size', value + 'pt'); },
        color: function (value, fallback) {
            if (value === 'inherit') { unstyled('color'); return; }
            styled('color', fallback && /^var\(/i.test(value) ? value.replace(/\)\s*$/, ', ' + fallback + ')') : value);
        },
        highlight: function (value, cls) {
            if (value === 'transparent') { unstyled('background-color'); return; }
            var entry = palette.filter(function (one) { return one.css.toLowerCase() === value.toLowerCase(); })[0];
            var name = cls || (entry ? entry.cls : '');
            var marked = wrap(function () { var made = doc.createElement('mark'); if (name) { made.className = name; } return made; });
            if (marked && name && !ruleOf(sheetText(), 'mark.' + name)) { setRule('mark.' + name, { 'background-color': value }); }
        },
        link: function (address) { if (address) { exec('createLink', linked(address)); } else { exec('unlink'); } },
        insertInline: function (html) {
            var range = selected();
            if (!range) { return ''; }
            var made = fragment(html), last = made.lastChild;
            range.deleteContents();
            range.insertNode(made);
            caretAfter(last);
            changed();
            return 'ok';
        },
        // On the ground the paste is a block after the one the right click was beside.
        pasteRich: function (html, value, onGround) {
            if (onGround) {
                var range = spot ? doc.caretRangeFromPoint(spot.x, spot.y) : selected(), top = range && topOf(range.startContainer);
                var made = fragment(html || escaped(value)), last = made.lastChild;
                if (top) { top.parentNode.insertBefore(made, top.nextSibling); } else { root().appendChild(made); }
                caretAfter(last);
                changed();
            } else if (html) {
                return core.insertInline(html) ? 'pasted' : '';
            } else {
                exec('insertText', value);
            }
            return 'pasted';
        },
        pictureInfo: function () {
            var img = picture();
            if (!img) { return ''; }
            var link = img.closest('a'), figure = img.closest('figure'), caption = figure && figure.querySelector('figcaption');
            var captionOk = !caption || !caption.children.length;
            return JSON.stringify({
                src: source(img), shown: img.currentSrc || img.src, width: img.naturalWidth, height: img.naturalHeight,
                alt: img.getAttribute('alt') || '', hasAlt: img.hasAttribute('alt'), title: img.getAttribute('title') || '',
                link: link ? link.getAttribute('href') || '' : '', linkOk: !link || !link.textContent.trim(),
                caption: caption ? caption.textContent.trim() : '', captionOk: captionOk,
                captionWhy: captionOk ? '' : 'This caption has its own formatting. Change it in the page.', align: alignOf(img)
            });
        },
        setPictureInfo: function (json) {
            var img = picture(), info = JSON.parse(json);
            if (!img) { return; }
            img.setAttribute('alt', info.decorative ? '' : info.alt);
            if (info.title) { img.setAttribute('title', info.title); } else { img.removeAttribute('title'); }
            var link = img.closest('a');
            if (!link || !link.textContent.trim()) {
                if (info.link && !link) {
                    link = doc.createElement('a');
                    img.replaceWith(link);
                    link.appendChild(img);
                }
                if (info.link) { link.setAttribute('href', info.link); } else if (link) { unwrap(link); }
            }
            var held = img.closest('a') || img, figure = img.closest('figure'), caption = figure && figure.querySelector('figcaption');
            if (!caption || !caption.children.length) {
                if (info.caption && !figure) {
                    figure = doc.createElement('figure');
                    held.replaceWith(figure);
                    figure.appendChild(held);
                }
                if (info.caption) {
                    caption = caption || figure.appendChild(doc.createElement('figcaption'));
                    caption.textContent = info.caption;
                } else if (caption) {
                    caption.remove();
                }
            }
            setAlign(img, info.align);
            changed();
        },
        deleteHere: function () {
            var media = context && context.isConnected && context.closest('img,video,audio,svg');
            if (media && inside(media)) { media.remove(); context = null; changed(); } else { exec('delete'); }
        },
        removePicture: function (src) {
            var gone = pictures().filter(function (img) { return source(img) === src; });
            gone.forEach(function (img) { img.remove(); });
            if (gone.length) { changed(); }
            return gone.length;
        },
        renameFile: function (oldName, newName) {
            var count = 0;
            each(root().querySelectorAll('[src],[href]'), function (node) {
                ['src', 'href'].forEach(function (name) {
                    var value = renamedIn(name === 'src' ? source(node) : node.getAttribute(name), oldName, newName);
                    if (value === null) { return; }
                    node.setAttribute(name, value);
                    if (name === 'src') { node.removeAttribute('data-hb-src'); }
                    count++;
                });
            });
            if (count) { changed(); }
            return count;
        },
        // Pictures load again under a new generation folder (~gN/), which HtmlBox serves from the
        // same file; their sources as written are kept in data-hb-src until the page is written.
        reloadPictures: function (names) {
            var wanted = names ? JSON.parse(names).map(function (name) { return name.split(/[\\/]/).pop().toLowerCase(); }) : null, count = 0;
            generation++;
            pictures().forEach(function (img) {
                var address;
                try { address = new URL(source(img), doc.baseURI); } catch (e) { return; }
                var name = decodeURIComponent(address.pathname.split('/').pop()).toLowerCase();
                if (wanted ? wanted.indexOf(name) < 0 : img.complete && img.naturalWidth) { return; }
                if (address.host !== new URL(doc.baseURI).host) { return; }
                img.setAttribute('data-hb-src', source(img));
                address.pathname = '/~g' + generation + address.pathname.replace(/^\/~g\d+\//, '/');
                img.src = address.href;
                count++;
            });
            return count;
        },
        retargetPicture: function (from, to) {
            var found = pictures().filter(function (img) { return source(img) === from; });
            found.forEach(function (img) { img.removeAttribute('data-hb-src'); img.setAttribute('src', to); });
            if (!found.length) { return ''; }
            changed();
            return 'changed';
        },
        ensureTopPicture: function (src, alt) {
            var first = root().firstElementChild;
            var img = first && (first.nodeName === 'IMG' ? first : !first.textContent.trim() && first.querySelector('img'));
            if (img && source(img) === src) { return ''; }
            var made = doc.createElement('img');
            made.setAttribute('src', src);
            made.setAttribute('alt', alt);
            root().insertBefore(made, root().firstChild);
            changed();
            return 'placed';
        },
        dropPicture: function (id, address, x, y, alt, following, atDrop) {
            var img = doc.createElement('img');
            img.setAttribute('src', address);
            img.setAttribute('alt', alt);
            place(id, img.outerHTML, x, y, following, atDrop);
        },
        dropMarkup: function (id, html, x, y, following, atDrop) { place(id, html, x, y, following, atDrop); },
        dropMark: function (x, y) {
            var range = x === undefined ? null : doc.caretRangeFromPoint(x, y);
            var box = range && inside(range.startContainer) ? range.getClientRects()[0] || element(range.startContainer).getBoundingClientRect() : null;
            if (!box) { dropMark.style.display = 'none'; return; }
            var at = frame.getBoundingClientRect();
            dropMark.style.left = (at.left + box.left) + 'px';
            dropMark.style.top = (at.top + box.top) + 'px';
            dropMark.style.height = (box.height || 16) + 'px';
            dropMark.style.display = 'block';
        },
        caretIn: function (selector) {
            var range = selected(), found = range && element(range.startContainer).closest(selector);
            return found && inside(found) ? 'ok' : '';
        },
        insertAround: function (before, after, word) {
            var range = selected();
            if (!range) { return ''; }
            if (range.collapsed && word && range.startContainer.nodeType === 3) {
                var data = range.startContainer.data, from = range.startOffset, to = from;
                while (from > 0 && /[\p{L}\p{N}]/u.test(data[from - 1])) { from--; }
                while (to < data.length && /[\p{L}\p{N}]/u.test(data[to])) { to++; }
                range.setStart(range.startContainer, from);
                range.setEnd(range.startContainer, to);
            }
            var made = doc.createDocumentFragment();
            made.appendChild(fragment(before));
            made.appendChild(range.extractContents());
            made.appendChild(fragment(after));
            var last = made.lastChild;
            range.insertNode(made);
            caretAfter(last);
            changed();
            return 'ok';
        },
        insertBlockAfter: function (html, write) {
            var range = selected(), top = range && topOf(range.startContainer);
            if (!top) { return ''; }
            var made = fragment(html), first = made.firstElementChild;
            top.parentNode.insertBefore(made, top.nextSibling);
            if (write && first) { caretInto(first); }
            changed();
            return 'ok';
        },
        // Notes go into the section of their class: a chapter's (before its next heading 1) or the
        // page's last; the section is made when there is none.
        insertIntoSection: function (html, cls, byChapter, write) {
            var range = selected();
            if (!range) { return ''; }
            var area = root(), top = topOf(range.startContainer), section = null, stop = null, node;
            if (byChapter) {
                for (node = top ? top.nextElementSibling : area.firstElementChild; node && node.nodeName !== 'H1'; node = node.nextElementSibling) {
                    if (node.nodeName === 'SECTION' && node.classList.contains(cls)) { section = node; }
                }
                stop = node;
            } else {
                each(area.children, function (one) { if (one.nodeName === 'SECTION' && one.classList.contains(cls)) { section = one; } });
            }
            if (!section) {
                section = doc.createElement('section');
                section.className = cls;
                area.insertBefore(section, stop);
            }
            var made = fragment(html), first = made.firstElementChild;
            section.appendChild(made);
            if (write && first) { caretInto(first); }
            changed();
            return 'ok';
        },
        replaceIn: function (selector, html) {
            var found = root().querySelector(selector);
            if (!found) { return ''; }
            found.innerHTML = html;
            changed();
            return 'ok';
        },
        // The blocks of the body as the page's own block reader cuts them: each block element or
        // comment, each picture standing alone, and each run of words and inline elements.
        getBlocks: function () {
            var found = [], run = null, gap = '', nodes = Array.prototype.slice.call(root().childNodes);
            var alone = function (at) {
                for (var next = at + 1; next < nodes.length; next++) {
                    if (nodes[next].nodeType === 3 && !/\S/.test(nodes[next].data)) { continue; }
                    return nodes[next].nodeType === 8 || pageBlocks.test(nodes[next].nodeName) || mediaTags.test(nodes[next].nodeName);
                }
                return true;
            };
            nodes.forEach(function (node, at) {
                if (node.nodeType === 3 && !/\S/.test(node.data)) { gap += node.data; return; }
                var piece = node.nodeType === 1 ? node.outerHTML : node.nodeType === 8 ? '<!--' + node.data + '-->' : escaped(node.data);
                if (node.nodeType === 8 || pageBlocks.test(node.nodeName) || (mediaTags.test(node.nodeName) && run === null && alone(at))) {
                    if (run !== null) { found.push(run); }
                    run = null;
                    found.push(piece);
                } else {
                    run = run === null ? piece.replace(/^\s+/, '') : run + gap + piece;
                }
                gap = '';
            });
            if (run !== null) { found.push(run); }
            return found;
        },
        getTitle: function () { return doc.title; },
        setTitle: function (value) { doc.title = value; changed(); },
        metas: function () {
            var found = {};
            each(doc.head.querySelectorAll('meta[name]'), function (meta) { found[meta.getAttribute('name')] = meta.getAttribute('content') || ''; });
            return JSON.stringify(found);
        },
        getMeta: function (name) { var meta = metaNamed(name); return meta ? meta.getAttribute('content') || '' : ''; },
        setMeta: function (name, value) {
            var meta = metaNamed(name);
            if (!meta) { meta = doc.head.appendChild(doc.createElement('meta')); meta.setAttribute('name', name); }
            meta.setAttribute('content', value);
            changed();
        },
        getSheet: sheetText,
        setSheet: function (css) { ownSheet(true).textContent = css; changed(); },
        replaceSheet: function (css) {
            var sheet = ownSheet(true);
            each(doc.head.querySelectorAll('style:not([data-hb-own]):not([data-hb-extra])'), function (one) { if (one !== sheet) { one.remove(); } });
            sheet.textContent = css;
            changed();
        },
        getRule: function (selector) {
            var found = {}, probe = doc.createElement('div').style, declared = ruleDeclarations(selector);
            Object.keys(declared).forEach(function (name) { probe.setProperty(name, declared[name]); });
            for (var at = 0; at < probe.length; at++) { found[probe[at]] = probe.getPropertyValue(probe[at]); }
            Object.keys(declared).forEach(function (name) { found[name] = declared[name]; });
            return JSON.stringify(found);
        },
        setRule: function (selector, properties) { setRule(selector, properties); changed(); },
        setExtraStyle: function (name, css) {
            var extra = doc.head.querySelector('style[data-hb-extra="' + CSS.escape(name) + '"]');
            if (!extra) {
                extra = doc.createElement('style');
                extra.setAttribute('data-hb-extra', name);
                doc.head.insertBefore(extra, ownSheet(false));
            }
            extra.textContent = css;
        },
        look: function (selector) {
            var made = null, node = selector === 'html' ? doc.documentElement : root().querySelector(selector) || (made = sample(selector));
            if (!node) { return ''; }
            var style = win.getComputedStyle(node), above = win.getComputedStyle(node.parentElement || node), rule = ruleDeclarations(selector);
            var size = parseFloat(style.fontSize), probe = doc.createElement('div').style;
            Object.keys(rule).forEach(function (name) { probe.setProperty(name, rule[name]); });
            var found = {
                font: style.fontFamily, size: points(style.fontSize), bold: parseInt(style.fontWeight, 10) >= 600, italic: style.fontStyle === 'italic',
                color: hex(style.color), background: hex(style.backgroundColor),
                align: style.textAlign === 'start' ? 'left' : style.textAlign === 'end' ? 'right' : style.textAlign,
                line: style.lineHeight === 'normal' ? 0 : Math.round(parseFloat(style.lineHeight) / size * 100) / 100,
                before: points(style.marginTop), after: points(style.marginBottom), left: points(style.marginLeft), right: points(style.marginRight), first: points(style.textIndent),
                marker: style.listStyleType === 'none' || !(style.display === 'list-item' || /^(UL|OL)$/.test(node.nodeName)) ? '' : style.listStyleType,
                underline: style.textDecorationLine.indexOf('underline') >= 0, bodyWidth: doc.body.clientWidth, transform: style.textTransform,
                textShadow: style.textShadow !== 'none', sizePct: Math.round(size / parseFloat(above.fontSize) * 100),
                borderTop: points(style.borderTopWidth), borderRight: points(style.borderRightWidth), borderBottom: points(style.borderBottomWidth), borderLeft: points(style.borderLeftWidth),
                borderColor: style.borderTopStyle === 'none' ? '' : hex(style.borderTopColor), borderStyle: style.borderTopStyle === 'none' ? '' : style.borderTopStyle,
                padV: points(style.paddingTop), padH: points(style.paddingLeft), radius: points(style.borderTopLeftRadius), shadow: style.boxShadow !== 'none',
                widthPct: percent(probe.getPropertyValue('width')), maxPct: percent(probe.getPropertyValue('max-width')),
                placement: probe.getPropertyValue('margin-left') === 'auto' && probe.getPropertyValue('margin-right') === 'auto' ? 'center' : probe.getPropertyValue('margin-left') === 'auto' || style.cssFloat === 'right' ? 'right' : 'left',
                collapse: style.borderCollapse === 'collapse', spacing: points(style.borderSpacing),
                vAlign: /^(top|middle|bottom)$/.test(style.verticalAlign) ? style.verticalAlign : 'middle', captionSide: style.captionSide === 'bottom' ? 'bottom' : 'top'
            };
            if (made) { while (made.parentNode !== root()) { made = made.parentNode; } made.remove(); }
            return JSON.stringify(found);
        },
        used: function () {
            var found = [];
            each(root().querySelectorAll('*'), function (node) {
                var name = selectorOf(node);
                if (styleTags.test(node.nodeName) && found.indexOf(name) < 0) { found.push(name); }
            });
            return JSON.stringify(found);
        },
        exceptions: function (selector) { return String(excepted(selector).length); },
        resetExceptions: function (selector) {
            excepted(selector).forEach(function (node) { node.removeAttribute('style'); });
            changed();
        },
        findText: function () { return textMap().text; },
        findSelection: function () {
            var range = selected(), map = textMap();
            return range ? indexOf(map, range.startContainer, range.startOffset) + ',' + indexOf(map, range.endContainer, range.endOffset) : '0,0';
        },
        findSeed: function () { return String(win.getSelection()); },
        findSelect: function (start, end) {
            var range = stretch(textMap(), start, end);
            select(range);
            element(range.startContainer).scrollIntoView({ block: 'nearest' });
            return 'ok';
        },
        findMark: function (starts, lengths) {
            var map = textMap(), marks = new win.Highlight();
            starts.forEach(function (start, at) { marks.add(stretch(map, start, start + lengths[at])); });
            win.CSS.highlights.set('hb-find', marks);
            return starts.length;
        },
        findUnmark: function () { win.CSS.highlights.delete('hb-find'); return ''; },
        findReplace: function (start, end, value) { replaced(start, end, value); return 'ok'; },
        // Replaced from the last to the first, so the earlier places stay where they were found.
        findReplaceAll: function (starts, lengths, values, caretAt) {
            for (var at = starts.length - 1; at >= 0; at--) { replaced(starts[at], starts[at] + lengths[at], values[at]); }
            var map = textMap(), caret = stretch(map, Math.min(caretAt, map.text.length), Math.min(caretAt, map.text.length));
            select(caret);
            return starts.length;
        }
    };

    doc.addEventListener('input', changed);
    doc.addEventListener('selectionchange', state);
    // Keys the page does not use for editing go to HtmlBox, for the program's shortcuts (Ctrl+K
    // asks for a link).
    doc.addEventListener('keydown', function (e) {
        var letter = /^[a-z0-9]$/i.test(e.key) && (e.ctrlKey || e.altKey) && !(e.ctrlKey && !e.altKey && /^[abcivuxyz]$/i.test(e.key));
        if (!/^F\d+$/.test(e.key) && !letter) { return; }
        e.preventDefault();
        post(e.ctrlKey && !e.altKey && e.key.toLowerCase() === 'k' ? { k: 'key', name: 'link' } : { k: 'key', key: e.key, ctrl: e.ctrlKey, shift: e.shiftKey, alt: e.altKey });
    });
    doc.addEventListener('beforeinput', function (e) {
        var range = selected();
        if (tableOnly && !(range && element(range.startContainer).closest('td,th'))) { e.preventDefault(); }
    });
    // A paste goes to HtmlBox, which lets the program take it first: words (with the clip's picture,
    // if any) as 'pasterich', which HtmlBox answers with hb.pasteRich, and a picture alone as
    // 'pasted'. Plain text takes the words as the browser pastes them and refuses a picture alone.
    doc.addEventListener('paste', function (e) {
        var range = selected(), clip = e.clipboardData;
        if (locked || !range || (tableOnly && !element(range.startContainer).closest('td,th'))) { return; }
        var html = clip.getData('text/html').replace(/^[\s\S]*<!--StartFragment-->|<!--EndFragment-->[\s\S]*$/g, '').trim(), value = clip.getData('text/plain');
        var image = Array.prototype.filter.call(clip.files, function (file) { return /^image\//.test(file.type); })[0];
        if (support === 'plain') {
            if (image && !value) { e.preventDefault(); post({ k: 'refused', why: 'A picture cannot be put in plain text.' }); }
            return;
        }
        if (!html && !value && !image) { return; }
        e.preventDefault();
        var send = function (address) { post(html || value ? { k: 'pasterich', html: html, text: value, image: address } : { k: 'pasted', address: address }); };
        if (!image) { send(''); return; }
        var reader = new FileReader();
        reader.onload = function () { send(reader.result); };
        reader.readAsDataURL(image);
    });
    doc.addEventListener('contextmenu', function (e) {
        context = e.target;
        spot = e.target === root() ? { x: e.clientX, y: e.clientY } : null;
        var range = selected(), hit = doc.caretRangeFromPoint(e.clientX, e.clientY);
        if (rightClickWrites && hit && inside(hit.startContainer) && !(range && !range.collapsed && range.isPointInRange(hit.startContainer, hit.startOffset))) { select(hit); }
        var img = context.closest('img'), cell = tables && context.closest('td,th');
        post({
            k: 'rightclick', media: !!context.closest('img,video,audio,svg'), align: img ? alignOf(img) : '', ground: !!spot, src: img ? source(img) : '',
            cell: !!cell && inside(cell), headingRow: !!cell && heading(Array.prototype.slice.call(cell.parentNode.cells)), headingColumn: !!cell && heading(columnOf(cell))
        });
    });
    doc.addEventListener('click', function (e) {
        var link = e.target.closest && e.target.closest('a[href]');
        if (link && (locked || e.ctrlKey)) { e.preventDefault(); post({ k: 'link', href: link.getAttribute('href') }); }
    });
    doc.addEventListener('dragover', function (e) { if (e.dataTransfer.types.indexOf('Files') >= 0) { e.preventDefault(); } });
    doc.addEventListener('drop', function (e) {
        if (!e.dataTransfer.files.length) { return; }
        e.preventDefault();
        spot = { x: e.clientX, y: e.clientY };
        window.chrome.webview.postMessageWithAdditionalObjects(JSON.stringify({ k: 'dropped' }), e.dataTransfer.files);
    });
    doc.addEventListener('dragend', function (e) {
        var img = e.target.closest && e.target.closest('img');
        if (img) { post({ k: 'pictureDragged', src: source(img), effect: e.dataTransfer.dropEffect }); }
    });
    window.hb = core;
    post({ k: 'ready' });
}());
