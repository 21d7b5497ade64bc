''' <summary>
''' Plays the computer keyboard as a piano: Z to M is the octave from middle C (Z = C, S = C sharp,
''' X = D...), Q to U the octave above it, with the black keys on the row above each.
''' </summary>
Public Class KeyboardController
    Private Const Layout As String = "ZSXDCVGBHNJMQ2W3ER5T6Y7U"

    ''' <summary>
    ''' The note index (semitones from A 440, so Z gives -9) of a key; Integer.MinValue for a key
    ''' outside the layout.
    ''' </summary>
    Public Shared Function GetNoteIndex(ByVal Key As Keys) As Integer
        Dim Index As Integer = Layout.IndexOf(ChrW(Key And Keys.KeyCode))
        If Index < 0 Then Return Integer.MinValue
        Return Index - 9
    End Function
End Class
