' Drives an embedded WebView2 window through Google's pages in two phases: first it gets a
' sixteen-letter App Key from the App Passwords page, then it sets Gmail's POP options so that
' Gmail deletes or keeps its own copy of collected mail. A one-second timer does all the looking.
' Each tick checks where the browser is, waits while the person signs in, and runs an injected
' script whose short string answer moves the phase, the counters and the next navigation. Changing
' the POP page is split into a read-only pass and an acting pass, and every save is checked by
' reloading the page and reading it again. When a step cannot be finished in time, the window
' tells the person what to do by hand and shows a key box or a Done button, while what was seen is
' appended to a log file.
Option Strict On
Option Explicit On

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' DialogResult becomes OK only in Done; the Cancel button and Esc leave it at Cancel. Key and
''' GmailSet are meant to be read once the window has closed.
''' </summary>
Friend NotInheritable Class GmailHelper
    Inherits Form

    Private Const KeyPage As String = "https://myaccount.google.com/apppasswords"
    Private Const PopPage As String = "https://mail.google.com/mail/u/0/#settings/fwdandpop"
    Private Const TwoStepPage As String = "https://myaccount.google.com/signinoptions/twosv"
    ''' <summary>
    ''' Used here only to name the fallback log folder. The app name KeyScript types into Google's
    ''' box is written out inside that script, so renaming the app means changing both.
    ''' </summary>
    Private Const AppName As String = "Desktop Minder"

    ''' <summary>
    ''' _Key is filled either from KeyScript's KEY: answer or from the hand-typed box, in both cases
    ''' as sixteen lowercase letters with no spaces. _GmailSet turns True only when a read-only look
    ''' answers OK.
    ''' </summary>
    Private _Key As String
    Private _GmailSet As Boolean
    Private ReadOnly Wanted As Keeping
    ''' <summary>
    ''' NeedKey decides whether the window opens on App Passwords and runs the key phase first, or
    ''' goes straight to Gmail's POP settings.
    ''' </summary>
    Private ReadOnly NeedKey As Boolean

    ''' <summary>
    ''' Selects which look each tick runs; Finished makes every later tick return at once.
    ''' </summary>
    Private Phase As Phases
    Private WithEvents Browser As WebView2
    ''' <summary>
    ''' Stopped whenever the person must act, and restarted by the button or the step that resumes
    ''' the work.
    ''' </summary>
    Private WithEvents Ticking As Timer

    Private ReadOnly Says As Label
    Private ReadOnly Hand As TextBox
    Private ReadOnly Handed As Button
    Private ReadOnly Again As Button
    Private ReadOnly Finish As Button
    Private ReadOnly Cancelling As Button
    Private ReadOnly Foot As Panel

    ''' <summary>
    ''' The tick handler is an Async Sub, so the timer keeps firing while a script is awaited;
    ''' Looking turns those overlapping ticks away until the running one finishes.
    ''' </summary>
    Private Looking As Boolean
    ''' <summary>
    ''' Set when the acting pass answered something other than SAVING or MISSING, so the page may
    ''' hold choices that were made but never saved. The next OK is then not believed until a reload
    ''' shows it again.
    ''' </summary>
    Private Touched As Boolean
    ''' <summary>
    ''' Counts acting passes that answered MISSING; the third one hands the work to the person.
    ''' </summary>
    Private Refused As Integer
    ''' <summary>
    ''' Tick count before which the settings page is not read. After a reload it is set 3000 ahead,
    ''' so a reload at tick 50000 means nothing is read before 53000, giving Gmail time to rebuild
    ''' the page.
    ''' </summary>
    Private LookAfter As Long

    Private Const ReloadMoment As Long = 3000

    ''' <summary>
    ''' True only once the browser engine has started in OnShown. Use Key checks it to decide
    ''' between driving Gmail and showing the settings instructions straight away.
    ''' </summary>
    Private Ready As Boolean
    ''' <summary>
    ''' Start of the current phase's clock for the 25-second key limit and the 60-second settings
    ''' limit. The tick handler keeps resetting it while the sign-in page is showing, so time spent
    ''' signing in is not counted.
    ''' </summary>
    Private PhaseSince As Long
    ''' <summary>
    ''' Number of times Save Changes was pressed in this settings phase. Once it is above zero, a
    ''' WRONG answer is only counted and never acted on, so the script does not press Save a second
    ''' time.
    ''' </summary>
    Private Saves As Integer
    ''' <summary>
    ''' Tick count at which Save Changes was pressed, or 0 when no save is waiting to be checked.
    ''' While it is set, ticks wait 4500 before the page is reloaded and read afresh.
    ''' </summary>
    Private Verifying As Long
    ''' <summary>
    ''' Consecutive read-only MISSING answers; a WRONG or any other answer puts it back to 0, and
    ''' the sixteenth in a row hands the work over.
    ''' </summary>
    Private Missed As Integer
    ''' <summary>
    ''' WRONG answers seen after a save; the fifth one hands over, because Gmail is then taken not
    ''' to have kept the change.
    ''' </summary>
    Private Wronged As Integer

    ''' <summary>
    ''' Answers KEY: plus the key when a dialog shows sixteen lowercase letters. They may stand
    ''' alone in a leaf element of at most 24 characters, so a text of "abcd efgh ijkl mnop" (19
    ''' characters) becomes abcdefghijklmnop, or appear as four groups of four beside wording about
    ''' a generated app password. With no usable text box and wording that App Passwords are
    ''' unavailable, it answers NO2SV. Otherwise it fills the first visible non-search box through
    ''' the input prototype's value setter, fires input and change, clicks Create and answers
    ''' CREATING. From then on window.__dmMade keeps it answering WAIT until that document is
    ''' replaced.
    ''' </summary>
    Private Const KeyScript As String =
"(function () {
  function vis(e) { return !!(e.offsetWidth || e.offsetHeight || e.getClientRects().length); }
  function say(e) { return (e.innerText || e.textContent || '').replace(/\s+/g, ' ').trim(); }
  var dlg = document.querySelector('[role=dialog],[role=alertdialog]');
  if (dlg) {
    var all = [].slice.call(dlg.querySelectorAll('*'));
    for (var i = 0; i < all.length; i++) {
      var e = all[i];
      if (e.children.length) continue;
      var t = (e.textContent || '').trim();
      var s = t.replace(/\s+/g, '');
      if (t.length <= 24 && /^[a-z]{16}$/.test(s)) return 'KEY:' + s;
    }
    var said = dlg.innerText || '';
    var m = said.match(/\b([a-z]{4})\s+([a-z]{4})\s+([a-z]{4})\s+([a-z]{4})\b/);
    if (m && /generated|your app password/i.test(said)) return 'KEY:' + m.slice(1).join('');
  }
  var inputs = [].slice.call(document.querySelectorAll('input[type=text],input:not([type])')).filter(function (x) {
    var l = (x.getAttribute('aria-label') || '') + ' ' + (x.getAttribute('placeholder') || '') + ' ' + (x.getAttribute('role') || '');
    return vis(x) && !/search|combobox/i.test(l);
  });
  var body = (document.body.innerText || '').replace(/\s+/g, ' ').trim();
  if (!inputs.length && /not available for your account|isn.t available for your account|turn on 2-Step/i.test(body)) return 'NO2SV';
  if (window.__dmMade) return 'WAIT';
  if (!inputs.length) return 'WAIT';
  var box = inputs[0];
  var setter = Object.getOwnPropertyDescriptor(HTMLInputElement.prototype, 'value').set;
  box.focus();
  setter.call(box, 'Desktop Minder');
  box.dispatchEvent(new Event('input', {bubbles: true}));
  box.dispatchEvent(new Event('change', {bubbles: true}));
  var buttons = [].slice.call(document.querySelectorAll('button,[role=button]')).filter(vis);
  for (var j = 0; j < buttons.length; j++) {
    if (/^create$/i.test(say(buttons[j]))) { window.__dmMade = true; buttons[j].click(); return 'CREATING'; }
  }
  return 'WAIT';
})()"

    ''' <summary>
    ''' A function expression, not a call: SettingsScript supplies want (true asks for Gmail's copy
    ''' to be deleted) and act. Each look reads only drawn text. It needs exactly one POP status
    ''' line, one "When messages are accessed" line and one POP select just after that line, and it
    ''' answers MISSING when anything is in doubt. With act false it answers OK when POP is on, the
    ''' select already holds the wanted option and the page bears no mark of its own change, and
    ''' WRONG otherwise. With act true it may tick Enable POP for all mail (only while POP is off),
    ''' set the select, look again, then press the single ready Save Changes and answer SAVING.
    ''' </summary>
    Private Const PopScript As String =
"function (want, act) {
  var doc = document, body = doc.body, root = doc.documentElement, memo = new Map(), styles = new Map(), segs = [], flat = '', touched = false;

  function norm(t) { return String(t == null ? '' : t).replace(/\s+/g, ' ').trim(); }
  /* Never textContent in place of an empty innerText: that would read words that are not shown. */
  function say(e) { return norm(typeof e.innerText === 'string' ? e.innerText : e.textContent); }

  /* What is drawn. Each element's style is asked for once in a look: on a page of thousands of elements it
     is the asking that costs. A box hides what is in it when it is clear (opacity 0) or clipped down to a
     pixel: Gmail may leave an earlier visit's copy of this page in the document that way. */
  function css(e) {
    var s = styles.get(e);
    if (!s) { s = window.getComputedStyle(e); styles.set(e, s); }
    return s;
  }
  function veil(a) {
    var s, b, v = memo.get(a);
    if (v === undefined) {
      s = css(a);
      v = s.opacity === '0';
      if (!v && s.display !== 'inline' && s.display !== 'contents' && (s.overflowX !== 'visible' || s.overflowY !== 'visible')) {
        b = a.getBoundingClientRect();
        v = b.width <= 1 || b.height <= 1;
      }
      memo.set(a, v);
    }
    return v;
  }
  function under(a) {
    /* Up to the body and not through it: a page whose body is clipped to nothing by an app shell around it (nothing in
       the flow, so no height) still shows everything inside. */
    for (; a && a !== body && a !== root; a = a.parentElement) if (veil(a)) return true;
    return false;
  }
  function drawn(e) {
    var s = css(e);
    return s.visibility === 'visible' && (e.getClientRects().length > 0 || (s.display === 'contents' && !!e.parentElement && drawn(e.parentElement)));
  }
  /* A control may be see-through itself and still be the real one (a drawn stand-in lies beneath it), so for a
     control only what is above it counts; for words, the box they stand in counts too. */
  function seen(e) { return drawn(e) && !under(e.parentElement); }
  function reads(e) { return drawn(e) && !under(e); }

  /* All the words that can be read, in the order of the page, each piece with its place. What is not drawn is
     passed over whole, so the words are joined as the person sees them; lists and scripts have none. */
  function read() {
    var seenP = new Map(), n, p, ok, w = doc.createTreeWalker(body, 5, { acceptNode: function (e) {
      return e.nodeType === 1 && (/^(SCRIPT|STYLE|NOSCRIPT|TEMPLATE|TITLE|SELECT|TEXTAREA)$/.test(e.nodeName) || css(e).display === 'none') ? 2 : 1;
    } });
    segs = [];
    flat = '';
    while ((n = w.nextNode())) {
      if (n.nodeType !== 3) continue;
      p = n.parentNode;
      ok = seenP.get(p);
      if (ok === undefined) { ok = reads(p); seenP.set(p, ok); }
      if (!ok) continue;
      if (/\S/.test(n.data)) { segs.push({ n: n, a: flat.length }); flat += n.data; } else flat += ' ';
    }
  }
  /* Where words stand. n is the text node they end in. */
  function finds(rx) {
    var out = [], m, k, last;
    while ((m = rx.exec(flat))) {
      last = null;
      for (k = 0; k < segs.length && segs[k].a < m.index + m[0].length; k++) if (segs[k].a + segs[k].n.data.length > m.index) last = segs[k].n;
      if (last) out.push({ i: m.index, e: m.index + m[0].length, w: m[1], n: last });
    }
    return out;
  }
  /* How many letters stand between the end of those words and a control that follows them. */
  function gap(at, ctl) {
    var n = 0, k, t;
    for (k = 0; k < segs.length && n <= 40; k++) {
      t = segs[k];
      if (t.a + t.n.data.length <= at.e) continue;
      if (!(ctl.compareDocumentPosition(t.n) & 2)) break;
      n += (t.a < at.e ? t.n.data.slice(at.e - t.a) : t.n.data).replace(/\s/g, '').length;
    }
    return n;
  }

  function copies(sel) {
    for (var n = 0; n < sel.options.length; n++) if (/Gmail.s\s*copy/i.test(sel.options[n].text)) return true;
    return false;
  }
  function lone(e) { return e.querySelectorAll('input[type=radio]').length === 1; }
  /* A radio's OWN words and nobody else's: its label; or what aria says; or the words that follow it up to the
     end of the line or the next control; or the smallest piece of the page with words that holds no other radio. */
  function label(r) {
    var t = '', a = r.labels || [], n, s;
    for (n = 0; n < a.length; n++) if (reads(a[n]) && a[n].querySelectorAll('input[type=radio]').length < 2) t += ' ' + say(a[n]);
    if (!t.trim()) t = r.getAttribute('aria-label') || '';
    if (!t.trim()) {
      a = (r.getAttribute('aria-labelledby') || '').split(/\s+/);
      for (n = 0; n < a.length; n++) { s = a[n] ? doc.getElementById(a[n]) : null; if (s && reads(s)) t += ' ' + say(s); }
    }
    if (!t.trim()) {
      /* A radio alone in a cell or a span of its own: the words follow that cell or span. */
      for (n = r; n.parentElement !== body && lone(n.parentElement) && !say(n.parentElement); ) n = n.parentElement;
      for (s = n.nextSibling; s; s = s.nextSibling) {
        if (s.nodeType === 3) t += s.nodeValue;
        else if (s.nodeType === 1) {
          if (/^(BR|HR|INPUT|SELECT|TEXTAREA|BUTTON)$/.test(s.tagName) || s.querySelector('input,select,textarea,button')) break;
          if (reads(s)) t += ' ' + say(s);
        }
      }
    }
    if (!t.trim()) for (s = r.parentElement; s && s !== body && lone(s) && !t; s = s.parentElement) t = say(s);
    return norm(t);
  }

  /* Save Changes: the button whose words are exactly those. One that is disabled and lies off the page's
     top left corner is not a button anyone sees. */
  function ready(b) { return !b.disabled && !b.hasAttribute('disabled') && b.getAttribute('aria-disabled') !== 'true' && !b.matches(':disabled'); }
  function saves() {
    var b = [].slice.call(doc.querySelectorAll('button,[role=button],input[type=submit],input[type=button]')).filter(seen), out = [], n, t, r;
    for (n = 0; n < b.length; n++) {
      t = b[n].tagName === 'INPUT' ? norm(b[n].value) : say(b[n]);
      r = b[n].getBoundingClientRect();
      if (/^Save\s*Changes$/i.test(t) && !b[n].querySelector('button,[role=button]') &&
          !(!ready(b[n]) && (r.right + window.pageXOffset <= 0 || r.bottom + window.pageYOffset <= 0))) out.push(b[n]);
    }
    return out;
  }

  /* One look at the POP section from nothing. Answers a string when it cannot be sure, else what it found. */
  function look() {
    var st, ask, sels, rs, nm, grp, all, pick, rx, idx = -1, on, radio = null, forAll, i;
    memo.clear();
    styles.clear();
    read();
    st = finds(/Status\s*:\s*POP\s*is\s*(enabled|disabled)/gi);
    ask = finds(/When\s*messages\s*are\s*accessed\s*with\s*POP/gi);
    if (!finds(/POP\s*download/gi).length || st.length !== 1 || ask.length !== 1) return 'MISSING';
    /* Whether POP is on is what the status line says, never what the radios show: on an account switched on
       years ago none of them is checked, and clicking the first would serve all the old mail again. */
    on = st[0].w.toLowerCase() === 'enabled';
    forAll = /^\s*for\s*all\s*mail(?!\s*that)/i.test(flat.slice(st[0].e, st[0].e + 40));

    /* The POP list stands right after its words, with next to nothing said between. */
    sels = [].slice.call(doc.querySelectorAll('select')).filter(function (s) {
      return copies(s) && seen(s) && (ask[0].n.compareDocumentPosition(s) & 4) && gap(ask[0], s) <= 40;
    });
    if (sels.length !== 1 || sels[0].multiple) return 'MISSING';
    pick = sels[0];
    rx = want ? /^delete\s*Gmail.s\s*copy\W*$/i : /^keep\s*Gmail.s\s*copy\s*in\s*the\s*Inbox\W*$/i;
    for (i = 0; i < pick.options.length; i++) {
      if (rx.test(norm(pick.options[i].text))) { if (idx >= 0) return 'MISSING'; idx = i; }
    }
    if (idx < 0 || pick.options[idx].disabled) return 'MISSING';

    /* The POP radios: those whose words say so, and any that share a name with them. */
    rs = [].slice.call(doc.querySelectorAll('input[type=radio]')).filter(seen);
    nm = rs.map(label);
    function words(r) { return nm[rs.indexOf(r)]; }
    function popish(w) { return /^\W*(Enable|Disable)\s*POP\b/i.test(w); }
    grp = rs.filter(function (r, k) { return popish(nm[k]) || (!!r.name && rs.some(function (o, j) { return o.name === r.name && popish(nm[j]); })); });
    all = grp.filter(function (r) { return /^\W*Enable\s*POP\s*for\s*all\s*mail\b/i.test(words(r)); });
    if (!on) {
      /* Needed only now. It must be the first of its group, and every radio of the group must have words of
         its own, or the words of one radio may belong to another. */
      radio = all[0];
      if (all.length !== 1 || radio !== grp[0] || radio.matches(':disabled') || !grp.every(function (r) { return !!words(r); }) ||
          /(Enable|Disable)\s*POP[\s\S]*(Enable|Disable)\s*POP/i.test(words(radio))) return 'MISSING';
    }
    /* Save Changes saves the radios too. Where POP is on and one of them stands, by whatever hand, so that
       saving would switch POP off, or on for all the old mail of an account that serves only what came since
       a date, nothing is saved. */
    return { on: on, pick: pick, idx: idx, radio: radio, ticked: on && grp.some(function (r) { return r.checked && !(forAll && all.indexOf(r) >= 0); }) };
  }

  try {
    if (!body) return 'WAIT';
    if (!/POP\s*download/i.test(body.innerText || '')) {
      if (location.hostname.indexOf('mail.google.com') >= 0 && location.hash.indexOf('settings/fwdandpop') < 0) location.hash = '#settings/fwdandpop';
      return 'WAIT';
    }
    var s = look();
    if (typeof s === 'string') return s;

    /* The mark holds the very elements that were changed, so that a page built anew is a page not yet touched.
       Once Save Changes has been pressed on a page, that page is neither believed nor pressed again. */
    var mark = window.__dmPopDirty, pick = s.pick, move = pick.selectedIndex !== s.idx;
    var dirty = !!mark && (mark === true || mark === pick || mark.sel === pick || (!!s.radio && mark.rad === s.radio));
    if (s.on && !move && !dirty) return 'OK';
    if (!act) return 'WRONG';
    if (dirty && mark.pressed === true) return 'WAIT';
    var stop = dirty ? 'WAIT' : 'MISSING';
    if (saves().length > 1 || (s.on && move && pick.disabled) || s.ticked) return stop;
    /* POP is off and its radio already stands, the list is right, and not by this script: left alone. */
    if (!s.on && s.radio.checked && !move && !dirty) return 'WAIT';

    window.__dmPopDirty = mark = { sel: pick, rad: s.radio, pressed: false };
    touched = true;
    if (!s.on && !s.radio.checked) s.radio.click();
    if (move && !pick.disabled) {
      pick.selectedIndex = s.idx;
      pick.dispatchEvent(new Event('input', { bubbles: true }));
      pick.dispatchEvent(new Event('change', { bubbles: true }));
    }
    /* Clicking may have made the page anew: it is looked at again, and Save Changes is pressed only if the
       very list that was set is still there and still says what is wanted. */
    var t = look();
    if (typeof t === 'string' || t.pick !== pick || t.on !== s.on || pick.selectedIndex !== s.idx || (!s.on && !s.radio.checked)) return 'WAIT';
    /* Looked for only now: Gmail may keep it disabled until it has seen a change. */
    var b = saves();
    if (b.length !== 1 || !ready(b[0])) return 'WAIT';
    mark.pressed = true;
    b[0].click();
    return 'SAVING';
  } catch (e) {
    return touched ? 'WAIT' : 'MISSING';
  }
}"

    ''' <summary>
    ''' Builds the window: what is going on at the top, Google's pages below it, and at the foot the
    ''' box for a key typed by hand and the Try Again, Done and Cancel buttons, all but Cancel hidden
    ''' until they are wanted. The timer looks at the page once a second, from OnShown on.
    ''' </summary>
    Friend Sub New(Wanted As Keeping, NeedKey As Boolean)
        Me.Wanted = Wanted
        Me.NeedKey = NeedKey
        Text = If(NeedKey, "Gmail: App Key", "Gmail: Settings")
        ClientSize = New Size(1000, 760)
        StartPosition = FormStartPosition.CenterParent
        Says = New Label With {.Dock = DockStyle.Top, .Height = 60, .Padding = New Padding(10, 8, 10, 0)}
        ' The control exists from here on, but its CoreWebView2 stays Nothing until OnShown has
        ' started the engine, which is why Moved uses a null-conditional call and ticks wait for
        ' Ready.
        Browser = ShownWhenReady(New WebView2 With {.Dock = DockStyle.Fill})
        Foot = New Panel With {.Dock = DockStyle.Bottom, .Height = 44}
        Hand = New TextBox With {.Left = 10, .Top = 10, .Width = 220, .Visible = False}
        Handed = New Button With {.Text = "Use Key", .Left = 238, .Top = 8, .Width = 90, .Visible = False}
        Again = New Button With {.Text = "Try Again", .Width = 90, .Visible = False}
        Finish = New Button With {.Text = "Done", .Width = 90, .Visible = False}
        ' Together with CancelButton below, both this button and Esc close the window with Cancel
        ' without passing through Done.
        Cancelling = New Button With {.Text = "Cancel", .Width = 90, .DialogResult = DialogResult.Cancel}
        Ticking = New Timer With {.Interval = 1000}
        AddHandler Handed.Click, AddressOf Handed_Click
        AddHandler Again.Click, AddressOf Again_Click
        AddHandler Finish.Click, AddressOf Finish_Click
        ' Keeps Try Again, Done and Cancel pinned to the right edge whenever the foot panel
        ' changes width.
        AddHandler Foot.Resize, Sub() PlaceButtons()
        Foot.Controls.AddRange(New Control() {Hand, Handed, Again, Finish, Cancelling})
        ' WinForms docks the control added last first, so Says takes the top, Foot the bottom, and
        ' the Fill browser, added first, gets what is left between them.
        Controls.Add(Browser)
        Controls.Add(Foot)
        Controls.Add(Says)
        CancelButton = Cancelling
        PlaceButtons()
    End Sub

    Friend ReadOnly Property Key As String
        Get
            Return _Key
        End Get
    End Property

    Friend ReadOnly Property GmailSet As Boolean
        Get
            Return _GmailSet
        End Get
    End Property

    ''' <summary>
    ''' Lays the buttons out from the right, 10 pixels in from the edge with 8-pixel gaps. With a
    ''' 1000-pixel foot, Cancel sits at 900, Done at 802 and Try Again at 704.
    ''' </summary>
    Private Sub PlaceButtons()
        Cancelling.Top = 8 : Finish.Top = 8 : Again.Top = 8
        Cancelling.Left = Foot.ClientSize.Width - Cancelling.Width - 10
        Finish.Left = Cancelling.Left - Finish.Width - 8
        Again.Left = Finish.Left - Again.Width - 8
    End Sub

    ''' <summary>
    ''' Most ticks repeat the same message; assigning only when it differs avoids redrawing the
    ''' label every second.
    ''' </summary>
    Private Sub Say(What As String)
        If Says.Text <> What Then Says.Text = What
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Stops the ticks so that no new look starts against a window that is closing.
        Ticking.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Returns an empty host for anything Uri cannot parse, so the host checks in the tick simply
    ''' fail and the page helpers navigate to their own page.
    ''' </summary>
    Private Shared Function HostOf(Address As String) As String
        Try
            Return New Uri(Address).Host
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private LastMoved As Long

    ''' <summary>
    ''' Navigates at most once every 8000 ms, so a page that is still redirecting is not sent away
    ''' again on every tick. Setting LastMoved to 0 lets the next call go through at once.
    ''' A browser whose engine never started (the key typed by hand) goes nowhere.
    ''' </summary>
    Private Sub Moved(Where As String)
        If Net48.TickCount64 - LastMoved >= 8000 Then
            LastMoved = Net48.TickCount64
            Browser.CoreWebView2?.Navigate(Where)
        End If
    End Sub

    Private Sub Handed_Click(sender As Object, e As EventArgs)
        ' Drops spaces, trims and lowercases, so "ABCD efgh IJKL mnop" is accepted as
        ' abcdefghijklmnop. Digits or any other characters make it fail the check below.
        Dim Read As String = Hand.Text.Replace(" ", "").Trim().ToLowerInvariant()
        If Read.Length <> 16 OrElse Not Read.All(Function(C) C >= "a"c AndAlso C <= "z"c) Then
            Say("That is not sixteen letters. Type or paste the key exactly as Google shows it (the spaces do not matter).")
            Return
        End If
        _Key = Read
        Hand.Visible = False : Handed.Visible = False
        ' Without a started browser, Gmail cannot be driven, so the person is given the settings
        ' instructions at once.
        If Not Ready Then
            HandSettings()
            Return
        End If
        Say("The App Key is saved. Now Gmail's own settings...")
        SettingsBegin()
        Moved(PopPage)
        Ticking.Start()
    End Sub

    ''' <summary>
    ''' Resets every settings counter so the 60-second, three-refusal, sixteen-miss and five-wrong
    ''' limits all count from here. Zeroing LastMoved lets the Moved call that follows navigate at
    ''' once instead of waiting out the 8000 throttle.
    ''' </summary>
    Private Sub SettingsBegin()
        Phase = Phases.Settings : PhaseSince = Net48.TickCount64 : LastMoved = 0
        Saves = 0 : Wronged = 0 : Missed = 0 : Refused = 0 : Touched = False : LookAfter = 0 : Verifying = 0
    End Sub

    ''' <summary>
    ''' Shown only after NO2SV, when the ticks were stopped and the browser was sent to the 2-Step
    ''' page. It restarts the key phase and its 25-second clock, and navigates without waiting for
    ''' the throttle.
    ''' </summary>
    Private Sub Again_Click(sender As Object, e As EventArgs)
        Again.Visible = False
        Say("Trying again...")
        Phase = Phases.Key : PhaseSince = Net48.TickCount64 : LastMoved = 0
        Moved(KeyPage)
        Ticking.Start()
    End Sub

    ''' <summary>
    ''' Wraps PopScript into an immediately invoked call, so SettingsScript(True, False) gives
    ''' "(function (want, act) {...})(true, false)". ExecuteScriptAsync then returns the function's
    ''' string answer.
    ''' </summary>
    Friend Shared Function SettingsScript(Delete_ As Boolean, Act As Boolean) As String
        Return "(" & PopScript & ")(" & If(Delete_, "true", "false") & ", " & If(Act, "true", "false") & ")"
    End Function

    ''' <summary>
    ''' Ends the automatic work: the timer stops and the browser stays on whatever page it shows,
    ''' for the person to finish. Done then closes the window with GmailSet still False.
    ''' </summary>
    Private Sub HandSettings()
        Ticking.Stop()
        Say("I could not set Gmail up for you. On this page, under 'POP download': if the Status line says POP is disabled, choose 'Enable POP for all mail' (if it says enabled, leave that as it is). Under 'When messages are accessed with POP' choose " &
            If(Wanted = Keeping.Move, "'delete Gmail's copy'", "'keep Gmail's copy in the Inbox'") & ". Press Save Changes at the bottom, then press Done here.")
        Finish.Visible = True
    End Sub

    ''' <summary>
    ''' Builds a diagnostic snapshot of the POP page as a JSON string: the status text, every radio,
    ''' every select with the option texts shown only for the POP list and the 70 characters before
    ''' it, the Save Changes buttons, and any alerts or dialogs. Anything that looks like an e-mail
    ''' address is replaced, texts are cut short, and element paths go up at most nine ancestors.
    ''' </summary>
    Friend Const DescribeScript As String =
"(function () {
  function vis(e) { return !!(e.offsetWidth || e.offsetHeight || e.getClientRects().length); }
  function say(e) { return (e.innerText || e.textContent || '').replace(/\s+/g, ' ').trim(); }
  function cut(t, n) { t = String(t).replace(/\S+@\S+/g, '(address)'); return t.length > n ? t.slice(0, n) + '...' : t; }
  function path(e) {
    var p = [];
    for (var x = e, i = 0; x && x.tagName && i < 9; x = x.parentElement, i++) {
      var c = (typeof x.className === 'string' && x.className.trim()) ? '.' + x.className.trim().split(/\s+/).join('.') : '';
      p.push(x.tagName.toLowerCase() + c);
    }
    return p.join(' < ');
  }
  var out = {};
  try {
    var body = (document.body.innerText || '').replace(/\s+/g, ' ');
    var at = body.indexOf('Status:');
    out.status = at < 0 ? '' : cut(body.slice(at, at + 110), 110);
    out.radios = [].slice.call(document.querySelectorAll('input[type=radio]')).map(function (r) {
      var tied = !!(r.labels && r.labels.length);
      return { name: r.name || '', value: r.value || '', chosen: r.checked, seen: vis(r), off: !!r.disabled, tied: tied,
               words: cut(tied ? say(r.labels[0]) : '', 70), beside: cut(say(r.parentElement || r), 70), path: path(r) };
    });
    out.lists = [].slice.call(document.querySelectorAll('select')).map(function (s) {
      var texts = [].slice.call(s.options).map(function (o) { return o.text; });
      var ours = /Gmail.s copy/i.test(texts.join('|'));
      var before = '';
      if (ours) {
        try {
          var rg = document.createRange();
          rg.setStart(document.body, 0);
          rg.setEndBefore(s);
          before = cut(rg.toString().replace(/\s+/g, ' ').slice(-70), 80);
        } catch (e2) { before = '(not read)'; }
      }
      return { name: s.name || '', seen: vis(s), off: !!s.disabled, count: texts.length, chosen: s.selectedIndex,
               choices: ours ? texts : '(not shown)', before: before, path: path(s) };
    });
    out.saves = [].slice.call(document.querySelectorAll('button,[role=button],input[type=button],input[type=submit]')).filter(function (b) {
      return /^save changes$/i.test(say(b) || b.value || '');
    }).map(function (b) {
      return { tag: b.tagName.toLowerCase(), seen: vis(b), off: !!b.disabled, aria: b.getAttribute('aria-disabled') || '', path: path(b) };
    });
    out.drawn = document.querySelectorAll('[role=radio],[role=listbox],[role=combobox]').length;
    out.where = String(location.hash).slice(0, 60);
    out.frames = document.querySelectorAll('iframe').length;
    out.chars = (document.body.innerText || '').length;
    out.notices = [].slice.call(document.querySelectorAll('[role=alert],[role=alertdialog],[role=dialog]')).map(function (a) { return cut(say(a), 160); });
  } catch (e) { out.error = String(e && e.message ? e.message : e); }
  return JSON.stringify(out);
})()"

    ''' <summary>
    ''' Only records dialogs that appear during the settings phase. Anything thrown is swallowed, so
    ''' logging can never interrupt the page.
    ''' </summary>
    Private Sub Dialogued(sender As Object, e As CoreWebView2ScriptDialogOpeningEventArgs)
        Try
            If Phase <> Phases.Settings Then Return
            Dim Text As String = Regex.Replace(If(e.Message, ""), "\S+@\S+", "(address)")
            ' Masks sixteen lowercase letters written in groups of four, with or without single
            ' spaces, the form an App Key takes, before anything is written.
            Text = Regex.Replace(Text, "\b[a-z]{4}( ?[a-z]{4}){3}\b", "(key)")
            IO.File.AppendAllText(NotesPath(), DateTime.Now.ToString("HH:mm:ss") & "  Google's page put up a " & e.Kind.ToString() &
                " box: " & If(Text.Length > 300, Text.Substring(0, 300) & "...", Text) & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The last answer Noted wrote, so an answer repeated on every tick is logged once until it
    ''' changes.
    ''' </summary>
    Private LastNoted As String
    ''' <summary>
    ''' The page snapshot is added only once per window, beside the first answer that is neither
    ''' empty nor WAIT.
    ''' </summary>
    Private Described As Boolean

    Private Sub NotesBegun()
        Try
            Dim FileName As String = NotesPath()
            Dim Header As String = "Gmail helper, " & DateTime.Now.ToString("yyyy-MM-dd HH:mm") & ", Gmail's copy is to be " &
                If(Wanted = Keeping.Move, "deleted", "kept") & vbCrLf
            ' Appends to a log under 200000 bytes and starts the file over otherwise, so the log
            ' stays bounded across runs.
            If IO.File.Exists(FileName) AndAlso New IO.FileInfo(FileName).Length < 200000 Then
                IO.File.AppendAllText(FileName, vbCrLf & Header)
            Else
                IO.File.WriteAllText(FileName, Header)
            End If
        Catch
        End Try
    End Sub

    Friend Shared Function NotesPath() As String
        Dim Base As String = ""
        ' The first of these environment variables that names an existing folder wins; if none
        ' does, a folder under local application data is used.
        For Each V In {"OneDrive", "OneDriveConsumer", "OneDriveCommercial"}
            Dim Env As String = Environment.GetEnvironmentVariable(V)
            If Not String.IsNullOrWhiteSpace(Env) AndAlso IO.Directory.Exists(Env) Then
                Base = Env : Exit For
            End If
        Next
        If Base = "" Then
            Base = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", AppName)
        End If
        Dim Folder As String = IO.Path.Combine(Base, "Apps", "Norbenia")
        ' Has no effect when the folder already exists, so each caller can ask for the path
        ' without checking first.
        IO.Directory.CreateDirectory(Folder)
        Return IO.Path.Combine(Folder, "Gmail helper.log")
    End Function

    Private Sub Finish_Click(sender As Object, e As EventArgs)
        ' Reached only after the person has been told to finish by hand. The window closes with OK
        ' while GmailSet stays False, which lets the caller tell a hand-made setup from a
        ' confirmed one.
        Done(False)
    End Sub

    ''' <summary>
    ''' Used when the browser engine could not start. Ready stays False, so a key typed here leads
    ''' straight to the settings instructions.
    ''' </summary>
    Private Sub Handing()
        Ticking.Stop()
        Hand.Visible = True : Handed.Visible = True
    End Sub

    Private Sub Done(Set_ As Boolean)
        ' Setting Finished first makes any tick that is still queued return at once instead of
        ' reading a page that is closing.
        Phase = Phases.Finished
        Ticking.Stop()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            ' The engine needs a user data folder even in private mode.
            Dim DataFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Set Up Email", "WebView2")
            Dim Env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, DataFolder, Nothing)
            Dim Options As CoreWebView2ControllerOptions = Env.CreateCoreWebView2ControllerOptions()
            ' In private mode no sign-in is kept between runs, so the person signs in to Google
            ' afresh each time.
            Options.IsInPrivateModeEnabled = True
            Await Browser.EnsureCoreWebView2Async(Env, Options)
            Browser.CoreWebView2.Settings.AreDevToolsEnabled = False
            Browser.CoreWebView2.Settings.IsStatusBarEnabled = False
            AddHandler Browser.CoreWebView2.ScriptDialogOpening, AddressOf Dialogued
            ' Set only after the dialog handler is attached, so the first tick never finds a
            ' browser that is only half set up.
            Ready = True
            NotesBegun()
            PhaseSince = Net48.TickCount64
            ' The first navigation bypasses Moved, leaving LastMoved at 0 for the first throttled
            ' call.
            Browser.CoreWebView2.Navigate(If(NeedKey, KeyPage, PopPage))
            Ticking.Start()
        Catch ex As Exception
            Say("This computer's web browser (WebView2) could not be started, so Google cannot be opened here: " & ex.Message)
            Handing()
        End Try
    End Sub

    Private Async Sub Ticking_Tick(sender As Object, e As EventArgs) Handles Ticking.Tick
        ' Ticks that arrive while a look is running, before the engine is ready, or after Done are
        ' dropped rather than queued.
        If Looking OrElse Not Ready OrElse Phase = Phases.Finished Then Return
        Looking = True
        Try
            Dim Here As String = Browser.CoreWebView2.Source
            Dim Host As String = HostOf(Here)
            ' While the person is on Google's sign-in host, nothing is read or clicked. PhaseSince
            ' keeps moving forward, so the time limits start only once they are signed in.
            If Host.EndsWith("accounts.google.com", StringComparison.OrdinalIgnoreCase) Then
                Say("Sign in to Google in this window. Nothing is typed for you, and this program does not see it. It carries on by itself when you are in.")
                PhaseSince = Net48.TickCount64
                Return
            End If
            If Phase = Phases.Key Then
                Await LookForKey(Here, Host)
            ElseIf Phase = Phases.Settings Then
                Await LookAtSettings(Here, Host)
            End If
        Catch ex As Exception
        Finally
            Looking = False
        End Try
    End Sub

    ''' <summary>
    ''' ExecuteScriptAsync returns the script's result as JSON, so a quoted string becomes plain
    ''' text here. A null result comes back as "", and a result that is not a string throws and also
    ''' becomes "", which the callers treat as no answer.
    ''' </summary>
    Private Async Function Asked(Script As String) As Task(Of String)
        Try
            Dim Raw As String = Await Browser.CoreWebView2.ExecuteScriptAsync(Script)
            Return If(JsonSerializer.Deserialize(Of String)(Raw), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Async Function LookForKey(Here As String, Host As String) As Task
        ' A prefix test, so the App Passwords address with a query or hash added still counts as
        ' being there.
        If Not Here.StartsWith(KeyPage, StringComparison.OrdinalIgnoreCase) Then
            Say("Taking you to Google's App Passwords...")
            Moved(KeyPage)
            Return
        End If
        Dim Answer As String = Await Asked(KeyScript)
        ' The key is kept before the settings phase begins, so it survives even if the Gmail part
        ' ends up handed over.
        If Answer.StartsWith("KEY:", StringComparison.Ordinal) Then
            _Key = Answer.Substring(4)
            Say("The App Key is made. Now Gmail's own settings...")
            SettingsBegin()
            Moved(PopPage)
        ElseIf Answer = "NO2SV" Then
            Ticking.Stop()
            Say("Google will not make an App Key until 2-Step Verification is on for this Google account. Turn it on in this window (Google walks you through it), then press Try Again.")
            ' Navigates directly rather than through Moved, because the ticks have stopped and
            ' this happens only once.
            Browser.CoreWebView2.Navigate(TwoStepPage)
            Again.Visible = True
        ElseIf Answer = "CREATING" Then
            Say("Making the App Key...")
        Else
            Say("Making the App Key...")
            ' CREATING is answered only for the click itself; later looks on that page answer
            ' WAIT, so this clock, counted from the phase start, still limits how long Google is
            ' given to show the key.
            If Net48.TickCount64 - PhaseSince > 25000 Then
                Ticking.Stop()
                Say("I could not make the key for you. On this page, name an app 'Desktop Minder', press Create, and type or paste the sixteen letters Google shows into the box below.")
                Hand.Visible = True : Handed.Visible = True
                Hand.Focus()
            End If
        End If
    End Function

    Private Async Function LookAtSettings(Here As String, Host As String) As Task
        ' Any host other than Gmail, for example the account pages after the key phase, is sent to
        ' the POP settings, at most once every 8000.
        If Not Host.EndsWith("mail.google.com", StringComparison.OrdinalIgnoreCase) Then
            Say("Opening Gmail's settings...")
            Moved(PopPage)
            Return
        End If
        ' A save is waiting to be checked. After 4500 the page is recorded, then reloaded, because
        ' the acting script's mark holds the very elements it changed and only a page built anew
        ' can answer OK. The phase clock restarts so the check has its own full minute.
        If Verifying <> 0 Then
            If Net48.TickCount64 - Verifying < 4500 Then Return
            Verifying = 0
            LastMoved = 0
            Say("Checking that Gmail kept the settings...")
            Await Describe("the page after Save Changes, before it is loaded again")
            Browser.CoreWebView2.Reload()
            LookAfter = Net48.TickCount64 + ReloadMoment
            PhaseSince = Net48.TickCount64
            Return
        End If
        ' Gives the reloaded page ReloadMoment to settle before it is read.
        If Net48.TickCount64 < LookAfter Then Return
        ' Read-only pass: want is True when Gmail's copy is to be deleted, and act False means
        ' nothing on the page is clicked.
        Dim Found As String = Await Asked(SettingsScript(Wanted = Keeping.Move, False))
        Await Noted(Found)
        Select Case Found
            Case "OK"
                ' An OK right after the page was changed but never saved may only show choices
                ' that are still unsaved, so the page is reloaded once and read again before the
                ' result is believed.
                If Touched AndAlso Saves = 0 Then
                    Touched = False
                    Say("Checking what Gmail really holds...")
                    Browser.CoreWebView2.Reload()
                    LookAfter = Net48.TickCount64 + ReloadMoment
                    Return
                End If
                _GmailSet = True
                Say("Gmail is ready.")
                Done(True)
                Return
            Case "WRONG"
                Missed = 0
                ' After a save, WRONG means the reloaded page does not show the settings. It is
                ' counted rather than acted on, so Save Changes is never pressed twice in one
                ' phase.
                If Saves > 0 Then
                    Wronged += 1
                    If Wronged >= 5 Then
                        Await HandOver("Gmail did not hold the settings after Save Changes was pressed")
                    End If
                    Return
                End If
                ' Acting pass on the same page: it changes the radio and the list and presses Save
                ' Changes only when it can be sure of them.
                Dim Did As String = Await Asked(SettingsScript(Wanted = Keeping.Move, True))
                Await Noted("asked to change it: " & Did)
                ' After a press, the tick goes into the Verifying wait instead of reading the page
                ' again right away.
                If Did = "SAVING" Then
                    Saves += 1
                    Say("Saving Gmail's settings...")
                    Verifying = Net48.TickCount64
                    Return
                ElseIf Did = "MISSING" Then
                    Refused += 1
                    If Refused >= 3 Then
                        Await HandOver("the page would not be changed")
                        Return
                    End If
                ElseIf Did <> "" Then
                    Touched = True
                End If
            ' The read-only pass could not find the POP controls with certainty; at one look per
            ' second, the sixteenth miss in a row comes about 16 seconds after the last other
            ' answer.
            Case "MISSING"
                Wronged = 0
                Missed += 1
                If Missed > 15 Then
                    Await HandOver("the POP settings could not be told apart")
                    Return
                End If
            ' WAIT or an empty answer means the page is still loading, so the miss and wrong
            ' counts start over.
            Case Else
                Missed = 0
                Wronged = 0
        End Select
        Say(If(Wanted = Keeping.Move, "Setting Gmail to delete its own copy of mail collected here...", "Setting Gmail to keep its own copy of mail collected here..."))
        ' A limit that covers every answer above: a minute after PhaseSince without OK, the work
        ' is handed over.
        If Net48.TickCount64 - PhaseSince > 60000 Then
            Await HandOver("nothing was settled in a minute")
        End If
    End Function

    ''' <summary>
    ''' Writes each new answer with the time. The first answer that is neither empty nor WAIT also
    ''' gets the page snapshot, indented beneath it. Failures to write are ignored.
    ''' </summary>
    Private Async Function Noted(Answer As String) As Task
        Try
            If String.Equals(Answer, LastNoted, StringComparison.Ordinal) Then Return
            LastNoted = Answer
            Dim Lines As New List(Of String) From {DateTime.Now.ToString("HH:mm:ss") & "  " & If(Answer = "", "(no answer)", Answer)}
            If Not Described AndAlso Answer <> "" AndAlso Answer <> "WAIT" Then
                Described = True
                Lines.Add("    " & Await Asked(DescribeScript))
            End If
            IO.File.AppendAllLines(NotesPath(), Lines)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Writes a labelled page snapshot whenever it is called, regardless of Described or LastNoted.
    ''' </summary>
    Private Async Function Describe(What As String) As Task
        Try
            Dim FileName As String = NotesPath()
            Dim Line As String = DateTime.Now.ToString("HH:mm:ss") & "  " & What
            IO.File.AppendAllLines(FileName, {Line, "    " & Await Asked(DescribeScript)})
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Records the reason with a snapshot first, then stops the timer and shows the hand
    ''' instructions, so the log holds the page as it stood when the work was given up.
    ''' </summary>
    Private Async Function HandOver(Why As String) As Task
        Await Describe("handing over: " & Why)
        HandSettings()
    End Function

    ''' <summary>
    ''' Move asks for Gmail's copy to be deleted (the script's want is True), Copy for it to stay in
    ''' the Inbox.
    ''' </summary>
    Friend Enum Keeping As Integer
        Copy = 0
        Move = 1
    End Enum

    ''' <summary>
    ''' Key and Settings run in that order, though a window opened without NeedKey starts at
    ''' Settings; Finished is set only by Done.
    ''' </summary>
    Private Enum Phases As Integer
        Key = 0
        Settings = 1
        Finished = 2
    End Enum

End Class
