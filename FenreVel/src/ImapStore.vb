Option Strict On

Imports System.Collections.Concurrent
Imports MailKit.Net.Imap
Imports MailKit
Imports MimeKit
Imports Magick
Imports System.Security.Cryptography
