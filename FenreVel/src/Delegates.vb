' Declares three delegate shapes: an integer-returning panel snapper and two crawl callbacks.
Option Strict On

Public Delegate Function PanelSnapper(ByVal Wide As Integer, ByVal Least As Integer, ByVal Most As Integer) As Integer
Public Delegate Sub ProcessCrawledFolder(F As IO.DirectoryInfo)
Public Delegate Sub ProcessCrawledFile(F As IO.FileInfo)
