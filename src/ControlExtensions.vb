Imports System.Runtime.CompilerServices

Module ControlExtensions
    ''' <summary>
    ''' Removes every child control and disposes it with its own children and the fonts they set,
    ''' so a rebuilt panel frees the old window and GDI handles at once.
    ''' </summary>
    <Extension>
    Public Sub ClearAndDispose(controls As Control.ControlCollection)
        For Each c In controls.Cast(Of Control)().ToList()
            ' A font a control did not set is its parent's, which stays in use.
            Dim fonts = WithChildren(c).Where(Function(d) d.Font IsNot d.Parent.Font).Select(Function(d) d.Font).ToList()
            c.Dispose()
            fonts.ForEach(Sub(f) f.Dispose())
        Next
    End Sub

    Private Function WithChildren(c As Control) As IEnumerable(Of Control)
        Return {c}.Concat(c.Controls.Cast(Of Control)().SelectMany(AddressOf WithChildren))
    End Function
End Module
