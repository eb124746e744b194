''' <summary>
''' Szöveg, RTF vagy XML megjelenítő ablak
''' </summary>
Public Class frmFileViewer
    Inherits Form
    ''' <summary>A megjelenített tartalom (csak olvasható)</summary>
    Public WithEvents RichTextBox1 As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .WordWrap = False}

    Public Sub New()
        Size = New Drawing.Size(800, 600)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(RichTextBox1)
    End Sub
End Class
