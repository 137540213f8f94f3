Imports System.IO
Imports System.Text.Json
Imports FenreVel
Imports DesktopMinder.Document_Passwords

''' <summary> Form-logging for the browser: evidence of a form-log in, sight of one coming
'''          together, or spotting of a contradiction; the offering of what was seen; and the
'''          pages' saved logins for the login pocket. The saved book is the passwords file
'''          (BookFile); nothing learned for a web page is kept anywhere else. </summary>
Public NotInheritable Class WebLogins

    ''' <summary> Which passwords book the logins are kept in; when Blank the default. </summary>
    Public Shared Property BookFile As String

    ''' <summary> How many minutes a locked book is left locked before asking again. </summary>
    Public Shared Property Patience As Integer = 10

    ''' <summary> Happens when a form-login was offered and kept. </summary>
    Public Shared Event Kept As EventHandler

    ''' <summary>
    ''' Lives as long as the process and is emptied only by Forget.
    ''' </summary>
    Private Shared ReadOnly Passed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared Held As PasswordBook = Nothing
    Private Shared HeldStamp As DateTime = DateTime.MinValue
    Private Shared Touched As DateTime = DateTime.MinValue
    Private Shared GaveUp As DateTime = DateTime.MinValue
    Private Shared Opening As Task(Of Boolean) = Nothing
    Private Shared Watch As Timer = Nothing

    ''' <summary>
    ''' Everything here is Shared, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary> The passwords book's file: BookFile, or the default one when that is Blank. </summary>
    Private Shared ReadOnly Property Where() As String
        Get
            If Not String.IsNullOrEmpty(BookFile) Then Return BookFile
            Return DefaultFile
        End Get
    End Property

    Private Shared Function StampOf(ByVal FullPath As String) As DateTime
        ' A failing lookup stamps as MinValue, which differs from any real stamp and so counts as
        ' a change in Book.
        Try : Return File.GetLastWriteTimeUtc(FullPath)
        Catch : Return DateTime.MinValue
        End Try
    End Function

    ''' <summary> The book of logins, held open between helpings; opened again when the
    '''          book's file changed since, or when the last one is no longer there. </summary>
    Private Shared Function Book() As PasswordBook
        Try
            Dim FullPath As String = Where
            If Not File.Exists(FullPath) Then Lock() : Return Nothing
            Dim At As DateTime = StampOf(FullPath)
            If Held Is Nothing OrElse Not String.Equals(Held.FullPath, FullPath, StringComparison.OrdinalIgnoreCase) Then
                ' On a first call, or when BookFile now names another file, Lock disposes any book
                ' held for the old path before the new one is opened.
                Lock() : Held = PasswordBook.Open(FullPath) : HeldStamp = At
            ElseIf At <> HeldStamp Then
                If Held.IsUnlocked Then
                    ' The file changed on disk while the book is unlocked. The held book is saved
                    ' and its stamp taken afresh, so the next call does not treat the file as
                    ' changed again.
                    Dim Why As String = "" : Held.Save(Why) : HeldStamp = StampOf(FullPath)
                Else
                    ' A locked book is disposed and read again from the changed file.
                    Held.Dispose() : Held = PasswordBook.Open(FullPath) : HeldStamp = At
                End If
            End If
            Return Held
        Catch : Return Nothing
        End Try
    End Function

    ''' <summary> Whether the logins book is in use at all; except for an empty one,
    '''          which keeps nothing and is treated as left blank. </summary>
    Public Shared ReadOnly Property InUse() As Boolean
        Get
            Dim Panel As PasswordBook = Book()
            ' A book with no keys, or one that failed to read, counts as not in use.
            Return Panel IsNot Nothing AndAlso Panel.HasKeys AndAlso Not Panel.ReadFailed
        End Get
    End Property

    ''' <summary> Whether the logins book is open right now. </summary>
    Public Shared ReadOnly Property IsOpen() As Boolean
        Get
            ' Reads only Held and never touches the file or opens a book.
            Return Held IsNot Nothing AndAlso Held.IsUnlocked
        End Get
    End Property

    ''' <summary> The over-scheme address of the given web addresses page; or Blank when
    '''          it is not a page -- neither some other scheme nor a bare host -- or on failures. </summary>
    Public Shared Function SiteOf(ByVal Address As String) As String
        Try
            Dim Page As Uri = Nothing
            ' Only an absolute https address gives a site; any other scheme or a bare host gives
            ' Blank.
            If Not Uri.TryCreate(If(Address, ""), UriKind.Absolute, Page) Then Return ""
            If Not String.Equals(Page.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then Return ""
            Return PasswordEntry.HostOf(Address)
        Catch : Return ""
        End Try
    End Function

    ''' <summary> Whether the saved logins serve the given address' page with a login. </summary>
    Public Shared Function Serves(ByVal Address As String) As Boolean
        Return SiteOf(Address) <> "" AndAlso InUse()
    End Function

    ''' <summary> Whether a saved logins is at hand for the given address' page; the Book opens. </summary>
    Public Shared Function Knows(ByVal Address As String) As Boolean
        If Not Serves(Address) Then Return False
        Return Book().UsersFor(Address).Count > 0
    End Function

    Private Shared Sub Watching()
        ' Only one timer is ever created.
        If Watch IsNot Nothing Then Exit Sub
        ' 30000 ms is 30 seconds, so a book may stay open up to half a minute past IdleMinutes.
        Watch = New Timer With {.Interval = 30000}
        AddHandler Watch.Tick, Sub() CheckIdle()
        Watch.Start()
    End Sub

    ''' <summary> Locks a book left on yet not touched lately; worked, among else, beneath
    '''          the idle watch, so the book clears itself whether or not a form-login stirs. </summary>
    Public Shared Sub CheckIdle()
        ' Touched is set on every opening and use, so the idle span runs from the last helping.
        If IsOpen AndAlso (DateTime.UtcNow - Touched).TotalMinutes >= IdleMinutes Then Lock()
    End Sub

    ''' <summary> Locks the passwords book, and disposes the connection that held it. </summary>
    Public Shared Sub Lock()
        Try : If Held IsNot Nothing Then Held.Dispose()
        Catch
        End Try
        Held = Nothing : HeldStamp = DateTime.MinValue
    End Sub

    ''' <summary> Clears what evidence has been passed on and what times of leaving off,
    '''          so the detection may begin again, as it might for a new form-login. </summary>
    Public Shared Sub Forget()
        ' Resetting GaveUp lets the next ForPageAsync ask to open at once.
        GaveUp = DateTime.MinValue : Passed.Clear()
    End Sub

    ''' <summary> The helping to be offered: one of Found that matches the login shown,
    '''          judged by name; the first of Found when the shown shows none. </summary>
    Public Shared Function Chosen(ByVal Found As List(Of PasswordEntry), ByVal Showing As String) As PasswordEntry
        If Found Is Nothing OrElse Found.Count = 0 Then Return Nothing
        If String.IsNullOrWhiteSpace(Showing) Then Return Found(0)
        ' A shown name that matches no entry gives Nothing, not the first entry.
        Return Found.FirstOrDefault(Function(E) String.Equals(E.UserName, Showing.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary> The key that leaves a login key behind in passing by; the site and the
    '''          login together, so a contradiction offering a login elsewhere may not hide one. </summary>
    Private Shared Function PassKey(ByVal Address As String, ByVal User As String) As String
        ' The HashSet compares ignoring case, so "site|Ann" and "site|ANN" are one key.
        Return SiteOf(Address) & "|" & If(User, "").Trim()
    End Function

    Public Enum Offer
        ''' <summary> Nothing is offered. </summary>
        None
        ''' <summary> A login not known: the Save helping is to be offered. </summary>
        [Save]
        ''' <summary> The saved login does not come to that; the Update helping is to be offered. </summary>
        Update
    End Enum

    ''' <summary> What is to be offered on what has been seen, when asked. </summary>
    Public Shared Function Weigh(ByVal Address As String, ByVal User As String, ByVal Password As String) As Offer
        Try
            If String.IsNullOrEmpty(Password) OrElse Not Serves(Address) Then Return Offer.None
            Dim Login As String = If(User, "").Trim()
            ' Checked with the login as shown, before any blank login is replaced by the single
            ' saved user.
            If Passed.Contains(PassKey(Address, Login)) Then Return Offer.None
            Dim Saved As List(Of String) = Book().UsersFor(Address)

            ' A blank login with exactly one saved user is taken as that user. With several saved
            ' users nothing is offered, since the right one cannot be told.
            If Login = "" AndAlso Saved.Count = 1 Then Login = Saved(0)
            If Login = "" AndAlso Saved.Count > 1 Then Return Offer.None
            ' This also gives Save for a blank login on a page with no saved users.
            If Not Saved.Any(Function(U) String.Equals(U, Login, StringComparison.OrdinalIgnoreCase)) Then Return Offer.Save

            ' Telling Save from Update needs only user names, but comparing passwords needs an
            ' open book. Weigh never opens it, so a locked book never yields Update.
            If Not IsOpen() Then Return Offer.None
            Dim Known As PasswordEntry = Book().ForAddress(Address).FirstOrDefault(Function(E) String.Equals(E.UserName, Login, StringComparison.OrdinalIgnoreCase))
            If Known Is Nothing OrElse Known.Damaged Then Return Offer.None
            Return If(Known.Password = Password, Offer.None, Offer.Update)
        Catch : Return Offer.None
        End Try
    End Function

    ''' <summary> The question asked for offer; each time the same to follow, although the
    '''          helping to be given differ, and so does the login to be kept. </summary>
    Public Shared Function Question(ByVal What As Offer, ByVal Address As String, ByVal User As String) As String
        Dim Page As String = SiteOf(Address) & If(String.IsNullOrWhiteSpace(User), "", " (" & User.Trim() & ")")
        Return If(What = Offer.Update, "Update the password for " & Page & " in your passwords?", "Save the password for " & Page & " in your passwords?")
    End Function

    ''' <summary> To leave behind the given site and login, that as no form-login have
    '''          been offered afresh, not even when the page is reloaded. </summary>
    Public Shared Sub Pass(ByVal Address As String, ByVal User As String)
        Passed.Add(PassKey(Address, User))
    End Sub

    Public Const PageScript As String =
"(function(){if(window.top!==window||window.__dmLogin)return;var L=window.__dmLogin={told:'',sent:''};" &
"function seen(e){try{if(!e||e.disabled||e.readOnly)return false;return e.getClientRects().length>0&&getComputedStyle(e).visibility!=='hidden';}catch(x){return false;}}" &
"function kind(e){return (e.getAttribute('type')||'text').toLowerCase();}" &
"function named(e){return /^(text|email|tel)$/.test(kind(e));}" &
"function says(e,loose){var c=(e.getAttribute('autocomplete')||'').toLowerCase();var n=(e.name||e.id||'').toLowerCase();return c.indexOf('username')>=0||/^(identifier|username|user|userid|login|loginfmt)$/.test(n)||(loose&&(n==='email'||kind(e)==='email'));}" &
"function pass(){var a=document.querySelectorAll('input[type=password]');for(var i=0;i<a.length;i++)if(seen(a[i]))return a[i];return null;}" &
"function user(p){var a=((p&&p.form)||document).querySelectorAll('input');var f=null;for(var i=0;i<a.length;i++){if(a[i]===p)break;if(named(a[i])&&seen(a[i]))f=a[i];}return f;}" &
"function alone(){var a=document.querySelectorAll('input');for(var i=0;i<a.length;i++)if(named(a[i])&&seen(a[i])&&says(a[i],false))return a[i];return null;}" &
"function kept(p){var a=((p&&p.form)||document).querySelectorAll('input');for(var i=0;i<a.length;i++){var e=a[i];if(e!==p&&e.value&&kind(e)!=='password'&&!seen(e)&&says(e,true))return e.value;}return '';}" &
"function who(p){var f=user(p);return f?f.value:kept(p);}" &
"function look(){var p=pass();var k=p?'p':(alone()?'u':'');if(!k){L.told='';return;}if(k!==L.told){L.told=k;window.chrome.webview.postMessage('dm-login-form:'+(p?who(p):''));}}" &
"function put(e,v){if(!e||e.value||!v)return false;Object.getOwnPropertyDescriptor(HTMLInputElement.prototype,'value').set.call(e,v);e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));return true;}" &
"L.fill=function(h,u,w){try{if(location.protocol!=='https:'||location.hostname.toLowerCase().replace(/^www\./,'')!==h)return 0;var n=0;var p=pass();if(p){var s=who(p);if(s&&u&&s.toLowerCase()!==u.toLowerCase())return 0;if(put(user(p),u))n++;if(put(p,w))n++;}else if(put(alone(),u))n++;return n;}catch(x){return 0;}};" &
"function used(){try{var p=pass();if(!p||!p.value)return;var m=JSON.stringify({u:who(p)||'',p:p.value});if(m===L.sent)return;L.sent=m;window.chrome.webview.postMessage('dm-login-used:'+m);}catch(x){}}" &
"document.addEventListener('submit',used,true);" &
"document.addEventListener('click',function(e){try{var n=e.target&&e.target.closest?e.target.closest('button,input[type=submit],input[type=button],[role=button],a'):null;if(n)used();}catch(x){}},true);" &
"document.addEventListener('keydown',function(e){if(e.key==='Enter')used();},true);" &
"var T=0;function soon(){if(T)return;T=setTimeout(function(){T=0;try{look();if(L.sent&&!pass()){L.sent='';window.chrome.webview.postMessage('dm-login-gone');}}catch(x){}},500);}" &
"function start(){soon();try{new MutationObserver(soon).observe(document.documentElement,{childList:true,subtree:true,attributes:true,attributeFilter:['style','class','hidden','type']});}catch(x){}}" &
"if(document.readyState==='loading')document.addEventListener('DOMContentLoaded',start);else start();})();"

    ''' <summary> The script putting a login in place. </summary>
    Public Shared Function FillScript(ByVal Address As String, ByVal One As PasswordEntry) As String
        Dim Host As String = SiteOf(Address)
        If Host = "" OrElse One Is Nothing Then Return ""
        ' Each value is serialized as a quoted, escaped JSON string, which is a valid JavaScript
        ' literal. The expression gives 0 when the page script is absent.
        Return "window.__dmLogin?window.__dmLogin.fill(" & JsonSerializer.Serialize(Host) & "," & JsonSerializer.Serialize(If(One.UserName, "")) & "," & JsonSerializer.Serialize(If(One.Password, "")) & "):0"
    End Function

    ''' <summary> Opens the book, asking once at a time; an opening that fails is remembered,
    '''          so that no asking follows for a while. </summary>
    Private Shared Async Function OpenAsync(ByVal Owner As Control) As Task(Of Boolean)
        Dim Panel As PasswordBook = Book()
        If Panel Is Nothing Then Return False
        If Panel.IsUnlocked Then Touched = DateTime.UtcNow : Return True
        ' Callers arriving while a prompt is pending await the same task, so only one prompt shows
        ' at a time.
        If Opening Is Nothing Then Opening = OpenBookAsync(Panel, Owner)

        Dim Opened As Boolean
        Try
            Opened = Await Opening
        Catch
            Opened = False
        Finally
            Opening = Nothing
        End Try

        If Opened Then
            Touched = DateTime.UtcNow
            ' The stamp is taken afresh so Book compares later writes against the file as it
            ' stands after opening.
            HeldStamp = StampOf(Panel.FullPath)
            Watching()
        Else
            ' ForPageAsync then asks no more for Patience minutes. KeepAsync does not consult
            ' this.
            GaveUp = DateTime.UtcNow
        End If
        Return Opened
    End Function

    ''' <summary> The saved logins of a page' address, the most reacent first; an opening,
    '''          a yet lapsed time since the lapse, etc. being tried in vain, Blank is given. </summary>
    Public Shared Async Function ForPageAsync(ByVal Address As String, ByVal Owner As Control) As Task(Of List(Of PasswordEntry))
        Dim Found As New List(Of PasswordEntry)
        Try
            If Not Knows(Address) Then Return Found

            If Not IsOpen Then
                ' GaveUp starts as MinValue, so the first opening is never held back.
                If (DateTime.UtcNow - GaveUp).TotalMinutes < Patience Then Return Found
                If Not Await OpenAsync(Owner) Then Return Found
            End If
            Touched = DateTime.UtcNow
            ' Damaged entries and those with no password are left out, and the most recently
            ' changed comes first.
            Return Book().ForAddress(Address).
                Where(Function(E) Not E.Damaged AndAlso E.Password <> "").
                OrderByDescending(Function(E) E.Changed).ToList()
        Catch : Return Found
        End Try
    End Function

    ''' <summary> The password of the named login of the page given; aren't the saved
    '''          logins wanting the Password, Blank is given. </summary>
    Public Shared Async Function PasswordForAsync(ByVal Address As String, ByVal User As String, ByVal Owner As Control) As Task(Of String)
        Dim Asked As String = If(User, "").Trim
        Dim Saved As List(Of PasswordEntry) = Await ForPageAsync(Address, Owner)
        ' Matches ignoring case. A blank user matches only an entry whose user name is blank.
        Dim Known As PasswordEntry = Saved.FirstOrDefault(Function(E) String.Equals(E.UserName, Asked, StringComparison.OrdinalIgnoreCase))
        Return If(Known Is Nothing, "", Known.Password)
    End Function

    ''' <summary> Keeps (or updates) the login of the page in the passwords book; it runs
    '''          through an opening when locked; security is assured through the passwords book
    '''          itself, the once supplied password only moved into it. </summary>
    Public Shared Async Function KeepAsync(ByVal Address As String, ByVal User As String, ByVal Password As String, ByVal Owner As Control, Optional ByVal Called As String = "") As Task(Of Boolean)
        Try
            If String.IsNullOrEmpty(Password) OrElse Not Serves(Address) Then Return False
            ' Always asks to open when locked, even within Patience of a failed opening.
            If Not Await OpenAsync(Owner) Then Return False

            Dim Panel As PasswordBook = Book()
            Dim Login As String = If(User, "").Trim()
            Dim Saved As List(Of PasswordEntry) = Panel.ForAddress(Address)
            ' With several saved users a blank login matches only an entry with a blank user name,
            ' and otherwise a new blank-named entry is added.
            If Login = "" AndAlso Saved.Count = 1 Then Login = Saved(0).UserName
            Dim Known As PasswordEntry = Saved.FirstOrDefault(Function(E) String.Equals(E.UserName, Login, StringComparison.OrdinalIgnoreCase))

            If Known IsNot Nothing Then
                ' An identical, undamaged password needs no write. A damaged entry is rewritten
                ' even when its password matches.
                If Known.Password = Password AndAlso Not Known.Damaged Then Touched = DateTime.UtcNow : Return True
                Dim Changed As PasswordEntry = Panel.Find(Known.Id)
                Changed.Password = Password : Panel.Update(Changed)
            Else
                Panel.Add(New PasswordEntry With { _
                    .Site = If(String.IsNullOrWhiteSpace(Called), SiteOf(Address), Called.Trim()), _
                    .Address = New Uri(Address).GetLeftPart(UriPartial.Authority) & "/", _
                    .UserName = Login, _
                    .Password = Password})
            End If

            ' When writing fails, the stamp is not retaken and Kept is not raised.
            If Not WriteBook(Panel, Owner) Then Return False
            ' Taken after the book's own write, so Book does not treat that write as an outside
            ' change.
            HeldStamp = StampOf(Panel.FullPath)
            Touched = DateTime.UtcNow
            RaiseEvent Kept(Nothing, EventArgs.Empty)
            Return True
        Catch : Return False
        End Try
    End Function

End Class
