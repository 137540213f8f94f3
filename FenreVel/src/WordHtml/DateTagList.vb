Option Strict On

Imports System.Windows
Imports System.Windows.Forms

Namespace WordHtml
End Namespace
