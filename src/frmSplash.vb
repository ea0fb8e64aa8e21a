''' <summary>
''' lblOznam is set by Splash.Text; this form adds no logic.
''' All controls and their layout are defined in the designer part of this class.
''' </summary>
Public Class frmSplash

End Class
