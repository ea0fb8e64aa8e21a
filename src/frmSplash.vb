''' <summary>
''' All controls and their layout are defined in the designer part of this class.
''' </summary>
Public Class frmSplash

End Class
