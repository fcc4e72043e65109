' Pairs the text a list shows with a separate value string; ToString returns Text, so a combo box
' shows the text and the caller reads Value from the selected item.
Namespace Support

Public NotInheritable Class ComboBoxItem
    Private _text As String
    Private _Value As String

#Region "Constructors"
    Sub New()
        Text = ""
        Value = ""
    End Sub


    ''' <summary>
    ''' This constructor stores textIn unchanged, while any later assignment through Text is
    ''' trimmed.
    ''' </summary>
    Sub New(ByVal textIn As String, ByVal valueIn As String)
        _text = textIn
        Value = valueIn
    End Sub
#End Region

#Region "Public Methods"

    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value.Trim()
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _Value

        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property


    Public Overrides Function ToString() As String
        Return Text
    End Function

#End Region
End Class

End Namespace
