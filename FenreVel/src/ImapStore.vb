Option Strict On

Imports System.Collections.Concurrent
Imports MailKit.Net.Imap
Imports MailKit
Imports MimeKit
Imports ImageMagick
Imports System.Security.Cryptography
