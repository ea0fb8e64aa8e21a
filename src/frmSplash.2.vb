''' <summary>
''' lblOznam is set by Splash.Text; this form adds no logic.
''' </summary>
Public Class frmSplash

End Class
