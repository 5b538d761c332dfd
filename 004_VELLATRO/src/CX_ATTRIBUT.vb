''' <summary>
''' declare one XML attribut
''' </summary>
Public Class CX_ATTRIBUT
    ' attribute name
    Private c_name As String
    ' attribute value 
    Private c_value As String

    ' name property
    Public Property name() As String
        Get
            Return c_name
        End Get
        Set(ByVal value As String)
            c_name = value
        End Set
    End Property
    ' value property
    Public Property value() As String
        Get
            Return c_value
        End Get
        Set(ByVal value As String)
            c_value = value
        End Set
    End Property
    ''' <summary>
    ''' return XML code
    ''' </summary>
    Public Function ToXml() As String
        ' The leading space separates this attribute from the tag name or the previous attribute;
        ' name "id" and value "7" give ' id="7"'.
        Return " " + c_name + "=""" + c_value + """"
    End Function
End Class
