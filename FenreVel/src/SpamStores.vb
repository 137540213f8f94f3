Option Strict On
Imports System.Collections.Concurrent
