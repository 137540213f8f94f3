Option Strict On

Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
