''' <summary>
''' Copies values from XML nodes into the public fields of an object through reflection. For each
''' field of the object's runtime type, the node whose name equals the field name is looked up. If
''' the field's type is on the accepted list, the node's inner text is converted with CTypeDynamic
''' and assigned. Fields with no matching node, or with other types, keep their values.
''' </summary>
Public Class DynamicTypeConversion

    'Int32(int)
    'UInt32
    'String
    'Boolean(bool)
    'Integer(int)

    Public Shared Function ccType(ByVal value As String, ByVal orgType As Type) As Object

        ' Matches on the CLR short type name, so an Integer argument arrives as "Int32". Unlisted
        ' types give Nothing, and text the target type cannot parse makes CType throw.
        Select Case orgType.Name

            Case "Int32"
                Return CType(value, Integer)
            Case "UInt32"
                Return CType(value, UInteger)
            Case "String"
                Return CType(value, String)
            Case "Boolean"
                Return CType(value, Boolean)
            Case "Integer"
                Return CType(value, Integer)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Sub SetFieldValueFromXMLNodeList(ByRef DestReflectionObject As Object, ByRef FieldNodeList As System.Xml.XmlNodeList)
        If FieldNodeList Is Nothing Then Return

        Dim DestFields As System.Reflection.FieldInfo() = DestReflectionObject.GetType.GetFields()

        For i = 0 To DestFields.Count - 1
            Dim xmlNode As System.Xml.XmlNode = Nothing
            xmlNode = findNodeInNodeList(DestFields(i).Name, FieldNodeList)
            If xmlNode Is Nothing Then Continue For
            If bAccpetDataType(DestFields(i).FieldType) Then DestFields(i).SetValue(DestReflectionObject, CTypeDynamic(xmlNode.InnerText, DestFields(i).FieldType))
        Next i

    End Sub

    Private Shared Function findNodeInNodeList(ByRef Name As String, ByRef FieldNodes As Xml.XmlNodeList) As Xml.XmlNode
        For Each individualNode As System.Xml.XmlNode In FieldNodes

            ' The first node carrying the field's name wins, and later duplicates are ignored.
            If individualNode.Name = Name Then
                Return individualNode
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function bAccpetDataType(ByVal type As Type)
        Select Case type.Name
            Case "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64", "Single", "Double", "Boolean", "String"
                Return True
        End Select
        Return False
    End Function

End Class
