Option Strict On
Imports System.Security.Cryptography
Imports MimeKit
