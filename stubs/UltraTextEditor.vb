' Stand-in for Infragistics' UltraTextEditor: a plain TextBox with the members the console's designer sets.
Namespace Infragistics.Win.UltraWinEditors

    ''' <summary>
    ''' The designer casts it to ISupportInitialize around its settings.
    ''' </summary>
    Public Class UltraTextEditor
        Inherits TextBox
        Implements ComponentModel.ISupportInitialize

        Public Property AlwaysInEditMode As Boolean

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
