''' <summary>
''' The editor named by the Editor attributes of the serial settings. Those properties are hidden
''' from the property grid, so the base editor's behaviour is all it needs.
''' </summary>
Public Class SelectedEditor
    Inherits System.Drawing.Design.UITypeEditor
End Class
