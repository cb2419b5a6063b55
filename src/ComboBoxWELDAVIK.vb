''' <summary>
''' Holds a list or combo box item with a Long id, display text, a mode flag and an optional image,
''' filled by one of three constructors and changed later through the properties; ToString returns
''' the text, so a control shows that text as the caption.
''' </summary>
Public Class ComboBoxWELDAVIK

    Private iintId As Long
    Private istrText As String
    Private iblnModo As Boolean
    Private iImagem As Image
    Sub New(ByVal pintId As Long, ByVal pstrText As String)
        'definido quando o objeto é criado
        iintId = pintId
        ' Calling ToString here means Nothing text throws NullReferenceException in this overload
        ' only; Modo stays False and Imagem Nothing.
        istrText = pstrText.ToString()
    End Sub
    Sub New(ByVal pintId As Long, ByVal pstrText As String, ByVal pblnMod As Boolean)
        'definido quando o objeto é criado
        iintId = pintId
        istrText = pstrText
        iblnModo = pblnMod
    End Sub
    Sub New(ByVal pintId As Long, ByVal pstrText As String, ByVal pblnMod As Boolean, ByVal pImagem As Image)
        'definido quando o objeto é criado
        iintId = pintId
        istrText = pstrText
        iblnModo = pblnMod
        iImagem = pImagem
    End Sub

    Public Property Id() As Object
        Get
            Return iintId
        End Get
        Set(ByVal value As Object)
            ' CLng converts the assigned value, so "12" stores 12, while non-numeric input throws
            ' InvalidCastException.
            iintId = CLng(value)
        End Set
    End Property
    Public Property Text() As String
        Get
            Return istrText
        End Get
        Set(ByVal value As String)
            istrText = value
        End Set
    End Property
    Public Property Modo() As Boolean
        Get
            Return iblnModo
        End Get
        Set(ByVal value As Boolean)
            iblnModo = value
        End Set
    End Property
    Public Property Imagem() As Image
        Get
            Return iImagem
        End Get
        Set(ByVal value As Image)
            iImagem = value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return istrText
    End Function
End Class
