Option Strict On
Option Explicit On

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

End Class
