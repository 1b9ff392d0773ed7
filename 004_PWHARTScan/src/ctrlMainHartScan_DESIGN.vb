Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Partial Public Class ctrlMainHartScan
    Inherits ctrlPWBase

#Region "Menu Region"

#End Region

End Class
