''' <summary>
''' A load column bound to a link, carrying the ~ (ignore missing target) and + (don't sync) flags
''' that GetDataCol parses from the column reference.
''' </summary>
Public Class DataloadColLink
    Inherits DataloadCol

    Public Property IgnoreMissingTarget As Boolean = False
    Public Property DontSync As Boolean = False

    Sub New(ByVal rId As String, Optional ByVal rIgnoreMissingTarget As Boolean = False, Optional ByVal rDontSync As Boolean = False)
        MyBase.New(rId)
        Me.IgnoreMissingTarget = rIgnoreMissingTarget
        Me.DontSync = rDontSync
    End Sub

    ''' <summary>
    ''' Reports DontSync inverted, as whether links are synced.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Id: {0}, Ignore Missing Target: {1}, Sync links: {2} ",
                             Me.Id, Me.IgnoreMissingTarget.ToString, (Not Me.DontSync).ToString)
    End Function

End Class
