Option Strict Off
Option Explicit On 

Imports System.Drawing.Bitmap
Imports System.Drawing.Graphics
Imports System.Drawing.Point
Imports System.Math


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows 窗体设计器生成的代码 "

#End Region

End Class
