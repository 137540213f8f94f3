// Find in a page (WebFindTarget): evaluated in an isolated world of each frame, where it answers
// "ready" and leaves dmFind to answer the calls WebFindTarget makes. The frame's text is the text it
// shows, white space folded as it is drawn and a line break between blocks; a place counts from 0 in
// it. Its version moves on when the text changes, and a call that names an older one answers "stale".
// Marks look as the code find's (dm-find-hit); the hit shown is chosen and painted dm-chosen as well.
(function () {
    'use strict';
    var text = '';
    // For each character of the text, the place in the page just before it (a text node and an
    // offset in it); a break between blocks, which stands for no character of the page, takes the
    // place after the character before it.
    var nodes = [], offsets = [];
    var version = 0;
    // The page changed since the text was last read; the change is told once after each reading.
    var dirty = true, told = true;
    var chosen = null;
    var sheet = new CSSStyleSheet();
    sheet.replaceSync('::highlight(dm-find-hit) { background-color: #ffe36e; } ::highlight(dm-chosen) { background-color: #f5a623; }');
    // Elements whose text is not shown as the page's text (or is another frame's).
    var unread = /^(script|style|template|noscript|textarea|select|iframe|frame|object|canvas|video|audio)$/i;

    var read = function () {
        var words = [], last = null, lastAt = 0, breaking = false, space = null, spaceAt = 0;
        nodes = [];
        offsets = [];
        var put = function (letter, node, at) { words.push(letter); nodes.push(node); offsets.push(at); };
        var take = function (letter, node, at) {
            if (last !== null && breaking) { put('\n', last, lastAt); } else if (last !== null && space !== null) { put(' ', space, spaceAt); }
            breaking = false;
            space = null;
            put(letter, node, at);
            last = node;
            lastAt = at + 1;
        };
        var walk = function (element, style) {
            for (var child = element.firstChild; child; child = child.nextSibling) {
                if (child.nodeType === 3 && style.visibility === 'visible') {
                    var kept = /^(pre|pre-wrap|break-spaces)$/.test(style.whiteSpace), lines = kept || style.whiteSpace === 'pre-line';
                    for (var i = 0; i < child.data.length; i++) {
                        var letter = child.data.charAt(i);
                        if (letter === '\n' && lines) {
                            take('\n', child, i);
                        } else if (!kept && /[ \t\n\r\f]/.test(letter)) {
                            if (space === null) { space = child; spaceAt = i; }
                        } else {
                            take(letter === '\u00a0' ? ' ' : letter, child, i);
                        }
                    }
                } else if (child.nodeType === 1 && !unread.test(child.localName)) {
                    var own = getComputedStyle(child);
                    if (own.display === 'none') { continue; }
                    var block = child.localName === 'br' || !/^(inline|contents)/.test(own.display);
                    breaking = breaking || block;
                    walk(child, own);
                    breaking = breaking || block;
                }
            }
        };
        var top = document.body || document.documentElement;
        if (top) { walk(top, getComputedStyle(top)); }
        text = words.join('');
    };
    var fresh = function () {
        var was = text;
        read();
        dirty = false;
        if (text !== was) { version++; }
    };

    // A place in the text as a place in the page, and back.
    var place = function (at) {
        return at < text.length ? [nodes[at], offsets[at]] : [nodes[text.length - 1], offsets[text.length - 1] + 1];
    };
    var range = function (from, to) {
        var made = document.createRange(), start = place(from), end = place(to);
        made.setStart(start[0], start[1]);
        made.setEnd(end[0], end[1]);
        return made;
    };
    var position = function (node, offset) {
        var point = document.createRange(), low = 0, high = text.length;
        point.setStart(node, offset);
        while (low < high) {
            var middle = (low + high) >> 1;
            if (point.comparePoint(nodes[middle], offsets[middle]) < 0) { low = middle + 1; } else { high = middle; }
        }
        return low;
    };

    // Paints the ranges as a highlight of the name; the chosen one lies over the marks.
    var paint = function (name, ranges) {
        if (document.adoptedStyleSheets.indexOf(sheet) < 0) { document.adoptedStyleSheets = document.adoptedStyleSheets.concat(sheet); }
        var light = new Highlight();
        light.priority = name === 'dm-chosen' ? 1 : 0;
        ranges.forEach(function (one) { light.add(one); });
        CSS.highlights.set(name, light);
    };
    // Brings the hit to the middle of the frame when it lies outside what is seen.
    var show = function (hit) {
        var seen = function () {
            var box = hit.getBoundingClientRect();
            return box.top >= 0 && box.bottom <= window.innerHeight && box.left >= 0 && box.right <= window.innerWidth;
        };
        if (seen()) { return; }
        var holder = hit.startContainer.parentElement;
        if (holder) { holder.scrollIntoView({ block: 'center', inline: 'nearest' }); }
        if (seen()) { return; }
        var box = hit.getBoundingClientRect();
        window.scrollBy((box.left + box.right - window.innerWidth) / 2, (box.top + box.bottom - window.innerHeight) / 2);
    };
    var unchoose = function () {
        chosen = null;
        CSS.highlights.delete('dm-chosen');
    };

    var watch = new MutationObserver(function () {
        dirty = true;
        if (told) { return; }
        told = true;
        if (typeof dmFindChanged === 'function') { dmFindChanged(String(version)); }
    });
    watch.observe(document, { childList: true, subtree: true, characterData: true });
    // The chosen hit is painted only while it is still what is selected.
    var moved = function () {
        var now = window.getSelection();
        if (chosen === null) { return; }
        if (now.rangeCount === 0 || now.getRangeAt(0).compareBoundaryPoints(Range.START_TO_START, chosen) !== 0 ||
            now.getRangeAt(0).compareBoundaryPoints(Range.END_TO_END, chosen) !== 0) { unchoose(); }
    };
    document.addEventListener('selectionchange', moved);

    window.dmFind = {
        // "version:text", read afresh.
        text: function () {
            fresh();
            told = false;
            return version + ':' + text;
        },
        // "start,end,1" where the selection (or the caret) is; "0,0,0" when the frame has none.
        selection: function () {
            var now = window.getSelection();
            if (now.rangeCount === 0) { return '0,0,0'; }
            if (dirty) { fresh(); }
            var at = now.getRangeAt(0);
            return position(at.startContainer, at.startOffset) + ',' + position(at.endContainer, at.endOffset) + ',1';
        },
        seed: function () { return String(window.getSelection()); },
        select: function (from, to, asked) {
            if (dirty) { fresh(); }
            if (asked !== version) { return 'stale'; }
            var hit = range(from, to), now = window.getSelection();
            now.removeAllRanges();
            now.addRange(hit);
            chosen = hit;
            paint('dm-chosen', [hit]);
            show(hit);
            return 'ok';
        },
        deselect: function () {
            window.getSelection().removeAllRanges();
            unchoose();
            return 'ok';
        },
        // Paints the spans (starts and lengths) of the text of that version; answers how many.
        mark: function (starts, lengths, asked) {
            if (dirty) { fresh(); }
            if (asked !== version) { return 'stale'; }
            var hits = starts.map(function (start, i) { return range(start, start + lengths[i]); });
            paint('dm-find-hit', hits);
            return hits.length;
        },
        unmark: function () {
            CSS.highlights.delete('dm-find-hit');
            return 'ok';
        },
        info: function () {
            var marks = CSS.highlights.get('dm-find-hit');
            return JSON.stringify({ address: location.href, version: version, length: text.length, marked: marks ? marks.size : 0, chosen: chosen !== null });
        },
        // Lets go of the page: no more watching, no paint, no sheet.
        release: function () {
            watch.disconnect();
            document.removeEventListener('selectionchange', moved);
            CSS.highlights.delete('dm-find-hit');
            unchoose();
            document.adoptedStyleSheets = document.adoptedStyleSheets.filter(function (one) { return one !== sheet; });
            return 'ok';
        }
    };
    return 'ready';
})();
