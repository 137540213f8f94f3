Option Strict On
Imports System.Windows.Forms
