Imports System.Reflection
Imports ZalvaRen.Cimera.Controls

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the console as the program does, on a new session with the stand-in server, and works it as a
''' user would: typed lines, keys, menus and the file picker.
''' </summary>
Public Class ConsoleDriver
    Implements IDisposable

    Public ReadOnly Form As Form_Console

    Public Sub New()
        gzSession = New CimeraSession
        Form = New Form_Console
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Types the line and presses Enter; returns what the log gained.
    ''' </summary>
    Public Function Enter(rLine As String) As String
        Dim lBefore As Integer = Log.Length
        Form.txtCmd.Text = rLine
        Raise("OnKeyPress", New KeyPressEventArgs(ChrW(13)))
        Return Log.Substring(Math.Min(lBefore, Log.Length))
    End Function

    Public Sub Succeeds(rLine As String)
        Assert.Equal(rLine & vbLf & "Command completed successfully" & vbLf, Enter(rLine))
    End Sub

    Public Sub Fails(rLine As String, rMessage As String)
        Assert.Equal(rLine & vbLf & rMessage & vbLf & "Command failed" & vbLf, Enter(rLine))
    End Sub

    Public Sub Press(rKey As Keys)
        Raise("OnKeyDown", New KeyEventArgs(rKey))
    End Sub

    Private Sub Raise(rMethod As String, rArgs As EventArgs)
        GetType(Control).GetMethod(rMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.txtCmd, {rArgs})
    End Sub

    ''' <summary>
    ''' Runs rAction, which opens the file picker, and picks rPath in it.
    ''' </summary>
    Public Sub PickFile(rPath As String, rAction As Action)
        Dim lTimer As New Timer With {.Interval = 200}
        AddHandler lTimer.Tick, Sub()
                                    lTimer.Stop()
                                    DialogField(Of ComboBox)("fileNameComboBox").Text = rPath
                                    DialogField(Of Button)("openSaveButton").PerformClick()
                                End Sub
        lTimer.Start()
        rAction()
    End Sub

    Private Function DialogField(Of T)(rName As String) As T
        Return DirectCast(GetType(FileDialog).GetField(rName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form.FilePicker), T)
    End Function

    ''' <summary>
    ''' The log, with line ends as vbLf.
    ''' </summary>
    Public ReadOnly Property Log As String
        Get
            Return Form.txtLog.Text.Replace(vbCrLf, vbLf)
        End Get
    End Property

    ''' <summary>
    ''' The stored item, or version, named so; exactly one must match.
    ''' </summary>
    Public Shared Function Stored(rName As String, Optional rVersion As String = "") As CIObject
        Dim lResults As New LiveObjects
        gzSession.Query(New CIQuery(CIObject.CIObjectType.CIObject, ge_CIDetail.Header, ge_CIDetail.Header, ge_CIDetail.None,
                                    New QueryAND(New QueryCondition("A$CINAME", QueryCondition.QueryOperator.Equals, rName),
                                                 New QueryCondition("A$CIVERSIONNAME", QueryCondition.QueryOperator.Equals, rVersion)), False, False), lResults, New ErrorInfo)
        Assert.Equal(1, lResults.Count)
        Dim lObject As CIObject = Nothing
        gzSession.GetObject(lResults.GetLiveObject(1).ObjectID, lObject, New ErrorInfo)
        Return lObject
    End Function

    ''' <summary>
    ''' Names (with "-version" for versions) of the targets of the object's links under the key, in order.
    ''' </summary>
    Public Shared Function Targets(rObject As CIObject, rKey As String) As String()
        If Not rObject.LinkSets.Exists(rKey) Then Return {}
        Return rObject.LinkSets(rKey).CILinks.Select(Function(l) TargetName(l.CILink.TargetObjectID)).ToArray
    End Function

    Private Shared Function TargetName(rId As String) As String
        Dim lObject As CIObject = Nothing
        gzSession.GetObject(rId, lObject, New ErrorInfo)
        If lObject.ItemID = "" Then Return lObject.Fields("FLD:A$CINAME").Value
        Return TargetName(lObject.ItemID) & "-" & lObject.Fields("FLD:A$CIVERSIONNAME").Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
    End Sub
End Class
