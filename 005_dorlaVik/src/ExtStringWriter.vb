' Collects text in memory like a StringWriter but reports a caller-chosen Encoding, so code that
' reads a writer's Encoding, such as an XML declaration, names that one instead of the default
' UTF-16.
Imports System.Text

Friend Class ExtStringWriter
    Inherits IO.StringWriter

    Private _Encoding As System.Text.Encoding

    Public Sub New(ByVal encoding As Encoding)
        _Encoding = encoding
    End Sub

    Public Sub New(ByVal formatProvider As IFormatProvider, _
                   ByVal encoding As Encoding)
        MyBase.New(formatProvider)
        _Encoding = encoding
    End Sub

    Public Sub New(ByVal sb As System.Text.StringBuilder, _
                   ByVal encoding As Encoding)
        MyBase.New(sb)
        _Encoding = encoding
    End Sub

    Public Sub New(ByVal sb As System.Text.StringBuilder, _
                   ByVal formatProvider As IFormatProvider, _
                   ByVal encoding As Encoding)
        MyBase.New(sb, formatProvider)
        _Encoding = encoding
    End Sub

    ''' <summary>
    ''' Returns whatever the constructor stored, Nothing included.
    ''' </summary>
    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return _Encoding
        End Get
    End Property

End Class
