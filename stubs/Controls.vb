' Stand-in for the configuration database's client controls (ZalvaRen.Cimera.Controls): the global session,
' the form base and the menu strip. Only the members the console calls.
Imports System.IO

Namespace ZalvaRen.Cimera.Controls

    Public Module CimeraGlobal
        ''' <summary>
        ''' The session with the server; the program's start makes it.
        ''' </summary>
        Public gzSession As CimeraSession
    End Module

    ''' <summary>
    ''' A form that comes back at the place and size it was closed with.
    ''' </summary>
    Public Class CimeraForm
        Inherits Form

        Private ReadOnly Property BoundsFile As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cimera", Name & ".bounds")
            End Get
        End Property

        Public Sub LoadLocationAndSize()
            If Not File.Exists(BoundsFile) Then Return
            Dim lBounds() As Integer = Array.ConvertAll(File.ReadAllText(BoundsFile).Split(","c), Function(s) CInt(s))
            StartPosition = FormStartPosition.Manual
            Bounds = New Drawing.Rectangle(lBounds(0), lBounds(1), lBounds(2), lBounds(3))
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            Directory.CreateDirectory(Path.GetDirectoryName(BoundsFile))
            File.WriteAllText(BoundsFile, String.Join(",", Left, Top, Width, Height))
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class BetterMenuStrip : Inherits MenuStrip : End Class

End Namespace
