Imports System.Reflection
Imports System.Xml
Imports System.Xml.Linq

Public Class UPnPSOAPResponse
    ''' <summary>
    ''' Returns one name/value pair per public field, in GetFields order, so the array is twice the
    ''' field count long. Fields A=1 and B="x" give {"A","1","B","x"}.
    ''' </summary>
    Public Shared Function GetSOAPArgs(ByVal SOAPObject) As String()
        Dim MyArgs() As String = Nothing

        Dim AllFields() As FieldInfo = SOAPObject.GetType.GetFields
        ' Sized before the loop because each field fills two slots, name then value.
        System.Array.Resize(MyArgs, AllFields.Count * 2)
        Dim j As Integer = 0
        For i = 0 To AllFields.Count - 1
            MyArgs(j) = AllFields(i).Name
            j += 1
            MyArgs(j) = CTypeDynamic(AllFields(i).GetValue(SOAPObject), GetType(String))
            j += 1
        Next
        Return MyArgs
    End Function
    ''' <summary>
    ''' The wrapper element takes the local name and namespace of soapAction exactly as they are,
    ''' with nothing appended.
    ''' </summary>
    Public Shared Function MakeSOAPResponse(ByVal soapAction As XElement, ByVal args() As String) As String
        Dim XMLnameSpace As String = soapAction.Name.NamespaceName
        Dim responseName As String = soapAction.Name.LocalName

        Dim ResponseArgs As New List(Of Tuple(Of String, String))
        If args IsNot Nothing Then
            ' args is read as name/value pairs, so its length must be even; an odd count reads
            ' past the end at args(i + 1).
            For i = 0 To args.Length - 1 Step 2
                ' InstanceID is left out of the reply together with its value.
                If args(i) = "InstanceID" Then
                    Continue For
                End If
                ResponseArgs.Add(Tuple.Create(Of String, String)(args(i), args(i + 1)))
            Next
        End If
        ' Values go through XmlEscape but names are inserted raw, so they must be valid XML
        ' element names. The appended empty string gives the last argument a trailing newline so
        ' the closing tag starts on its own line.
        MakeSOAPResponse = "<?xml version=""1.0"" encoding=""UTF-8""?>
<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">
  <s:Body>
    <u:" & responseName & " xmlns:u=""" & XMLnameSpace & """>
" & String.Join(vbNewLine, ResponseArgs.Select(Function(arg As Tuple(Of String, String)) "      <" & arg.Item1 & ">" & UPnPCommon.XmlEscape(arg.Item2) & "</" & arg.Item1 & ">").Concat(New String() {""})) & "    </u:" & responseName & ">
  </s:Body>
</s:Envelope>
"
    End Function
    Public Shared Function MakeSOAP401ErrorResponse() As String
        Return MakeSOAPErrorResponse(401, "Invalid Action")
    End Function
    ''' <summary>
    ''' errorDesc is inserted as is, so it must not contain markup characters. The fault code is
    ''' always s:Client, whatever errorCode is.
    ''' </summary>
    Public Shared Function MakeSOAPErrorResponse(ByVal errorCode As Integer, ByVal errorDesc As String) As String

        '401 Invalid Action
        'Such an action is not implemented. MUST be used 
        'if the action name is not associated with an action 
        'in this service. Special Notes: Until further notice, 
        'devices MAY return 401 in addition to any of the error 
        'codes specified in the strictly defined actions, below.
        '402 Invalid Args
        'Seen when the wrong number of arguments are sent, 
        'when an argument name is not valid, when 1 or more 
        'in/out directions are incorrect, when an argument is 
        'of the wrong data type (string instead of integer, etc),
        ' or when an argument value is not in the allowed value list.
        ' Defined in UPnP Document "UPnP-arch-DeviceArchitecture-v1.0-20080424.pdf"
        '403 Out of Memory
        'Returned when the device has no memory available to 
        'process the current request. Note: This does not 
        'mean static memory used to store state variable data, 
        'but instead refers to dynamic memory such as the 
        'heap, used to process requests.
        '501 Action Failed
        'May be returned in current or future versions of 
        'UPnP in the strictly defined actions. Should be 
        'returned under all uncertain or unknown conditions.
        '600-699
        'Reserved for future strictly defined actions. All 
        'assignments are Intel controlled and defined in the 
        'authoritative document for the associated service.
        '700-799
        'Reserved for future use by a UPnP Forum Working 
        'Committee. All assignments are UPnP Forum controlled 
        ' and defined in the authoritative document for the 
        'associated service.
        '800-899
        'Available for use by vendor-defined extensions.
        ' Must not be used by Intel or UPnP Forum Working 
        'Committees. All assignments are vendor controlled 
        'and must be defined in the vendor-specific expansion 
        'document.
        MakeSOAPErrorResponse = "<?xml version=""1.0""?>
<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">
  <s:Body>
       <s:Fault>
           <faultcode>s:Client</faultcode>
           <faultstring>UPnPError</faultstring>
           <detail>
               <UPnPError>
                   <errorCode>" & errorCode.ToString & "</errorCode>
                   <errorDescription>" & errorDesc & "</errorDescription>
               </UPnPError>
           </detail>
       </s:Fault>
  </s:Body>
</s:Envelope>
"
    End Function
End Class
