''' <summary>
''' Controls and their layout live in the designer half of this partial class.
''' </summary>
Class frmMasterVolume

End Class
