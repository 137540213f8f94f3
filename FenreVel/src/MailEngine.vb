Option Strict On

Imports MimeKit
