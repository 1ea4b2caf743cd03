' The form shown after an invalid login; it belongs to the larger program, and here it is an empty form.
Public Class frmSnipPit_Get
    Inherits System.Windows.Forms.Form
End Class
