' Stand-in for the MAPI33 library (a .NET wrapper over Extended MAPI), which no package registry
' serves. It holds only the members that the add-in calls. A message or a mail user reads the
' property values that the Outlook stand-in keeps in memory.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices

Namespace MAPI33

    Public Class MAPI
        Public Enum TYPE
            IndividualRecipient = 6
        End Enum

        ''' <summary>
        ''' Does nothing in this stub, while MAPI's MAPIInitialize sets up the MAPI subsystem for
        ''' the process before sessions or messages can be used.
        ''' </summary>
        Public Shared Sub Initialize(ByVal init As Object)
        End Sub

        Public Shared Sub Uninitialize()
        End Sub
    End Class

    Public Enum [Error]
        Success = 0
        NotFound = &H8004010F
        InvalidParameter = &H80070057
        NotEnoughMemory = &H8007000E
    End Enum

    ''' <summary>Property tags, with the values of the public MAPI specification.</summary>
    Public Enum Tags
        PR_SUBJECT = &H37001E
        PR_CLIENT_SUBMIT_TIME = &H390040
        PR_TRANSPORT_MESSAGE_HEADERS = &H7D001E
        PR_SENDER_EMAIL_ADDRESS = &HC1F001E
        PR_DISPLAY_CC = &HE03001E
        PR_DISPLAY_TO = &HE04001E
        PR_BODY_A = &H1000001E
        PR_HTML = &H10130102
        PR_ADDRTYPE = &H3002001E
        PR_EMAIL_ADDRESS = &H3003001E
        PR_CREATION_TIME = &H30070040
    End Enum

    Public Class MapiTypes
        Public MustInherit Class Value
        End Class

        Public Class MapiString
            Inherits Value
            Public Value As String
            Public Sub New(ByVal value As String)
                Me.Value = value
            End Sub
        End Class

        Public Class MapiSysTime
            Inherits Value
            Public Value As DateTime
            Public Sub New(ByVal value As DateTime)
                Me.Value = value
            End Sub
        End Class

        Public Class MapiBinary
            Inherits Value
            Public Value As Byte()
            Public Sub New(ByVal value As Byte())
                Me.Value = value
            End Sub
        End Class
    End Class

    Public Class ENTRYID
        Public ReadOnly Bytes As Byte()
        Public Sub New(ByVal bytes As Byte())
            Me.Bytes = bytes
        End Sub
    End Class

    ''' <summary>An opened object, to be turned into its interface by FromIUnknown.</summary>
    Public Class IUnknown
        Friend Target As Object
        Friend Sub New(ByVal target As Object)
            Me.Target = target
        End Sub
        Public Sub Dispose()
            Target = Nothing
        End Sub
    End Class

    ''' <summary>Properties held in memory. Dispose drops the wrapper's reference, not the data.</summary>
    Public MustInherit Class MapiProp
        Protected props As IDictionary(Of Tags, MapiTypes.Value)
        Private Const LARGE As Integer = 32768

        Protected Sub New(ByVal props As IDictionary(Of Tags, MapiTypes.Value))
            Me.props = props
        End Sub

        Public Function GetProps(ByVal tags As Tags(), ByVal flags As Integer, ByRef values As MapiTypes.Value()) As [Error]
            If props Is Nothing Then Return [Error].InvalidParameter
            Dim result(tags.Length - 1) As MapiTypes.Value
            For i As Integer = 0 To tags.Length - 1
                ' Here a missing tag fails the whole call with NotFound and no values; MAPI's
                ' GetProps instead returns the warning MAPI_W_ERRORS_RETURNED and marks each
                ' missing entry with an error-typed value.
                If Not props.TryGetValue(tags(i), result(i)) Then Return [Error].NotFound
                ' As in MAPI, a large string or binary value is to be read with OpenProperty.
                If TypeOf result(i) Is MapiTypes.MapiString AndAlso CType(result(i), MapiTypes.MapiString).Value.Length >= LARGE Then Return [Error].NotEnoughMemory
                If TypeOf result(i) Is MapiTypes.MapiBinary AndAlso CType(result(i), MapiTypes.MapiBinary).Value.Length >= LARGE Then Return [Error].NotEnoughMemory
            Next
            values = result
            Return [Error].Success
        End Function

        Public Sub Dispose()
            props = Nothing
        End Sub
    End Class

    <ComVisible(True)>
    Public Class IMessage
        Inherits MapiProp
        Private attachmentCount As Integer

        Public Sub New(ByVal props As IDictionary(Of Tags, MapiTypes.Value), ByVal attachmentCount As Integer)
            MyBase.New(props)
            Me.attachmentCount = attachmentCount
        End Sub

        ''' <summary>The object behind a pointer from Marshal.GetIUnknownForObject.</summary>
        Public Shared Narrowing Operator CType(ByVal ptr As IntPtr) As IMessage
            Return CType(FromPointer(ptr), IMessage)
        End Operator

        Friend Shared Function FromPointer(ByVal ptr As IntPtr) As Object
            Dim result As Object = Marshal.GetObjectForIUnknown(ptr)
            Marshal.Release(ptr)
            Return result
        End Function

        ''' <summary>Gives a stream over the bytes of a string or binary property.</summary>
        Public Function OpenProperty(ByVal tag As Tags, ByVal iid As Guid, ByVal interfaceOptions As UInteger, ByVal flags As Integer, ByRef unknown As IUnknown) As [Error]
            Dim value As MapiTypes.Value = Nothing
            If props Is Nothing OrElse Not iid.Equals(IStream.IID) OrElse Not props.TryGetValue(tag, value) Then Return [Error].NotFound
            Dim bytes As Byte()
            If TypeOf value Is MapiTypes.MapiBinary Then
                bytes = CType(value, MapiTypes.MapiBinary).Value
            ElseIf TypeOf value Is MapiTypes.MapiString Then
                bytes = System.Text.Encoding.Default.GetBytes(CType(value, MapiTypes.MapiString).Value)
            Else
                Return [Error].NotFound
            End If
            unknown = New IUnknown(New MemoryStream(bytes, False))
            Return [Error].Success
        End Function

        Public Function GetAttachmentTable(ByVal flags As Integer, ByRef table As IMAPITable) As [Error]
            If props Is Nothing Then Return [Error].InvalidParameter
            table = New IMAPITable(attachmentCount)
            Return [Error].Success
        End Function
    End Class

    Public Class IMailUser
        Inherits MapiProp

        Private Sub New(ByVal props As IDictionary(Of Tags, MapiTypes.Value))
            MyBase.New(props)
        End Sub

        Public Shared Function FromIUnknown(ByVal unknown As IUnknown) As IMailUser
            Return New IMailUser(CType(unknown.Target, IDictionary(Of Tags, MapiTypes.Value)))
        End Function
    End Class

    ''' <summary>The session of the mailbox owner, whose identity is a mail user with an SMTP address.</summary>
    <ComVisible(True)>
    Public Class IMAPISession
        Private ownerAddress As String

        Public Sub New(ByVal ownerAddress As String)
            Me.ownerAddress = ownerAddress
        End Sub

        Public Shared Narrowing Operator CType(ByVal ptr As IntPtr) As IMAPISession
            Return CType(IMessage.FromPointer(ptr), IMAPISession)
        End Operator

        Public Function QueryIdentity(ByRef entryID As ENTRYID) As [Error]
            If ownerAddress Is Nothing Then Return [Error].NotFound
            entryID = New ENTRYID(System.Text.Encoding.UTF8.GetBytes("SMTP:" & ownerAddress))
            Return [Error].Success
        End Function

        Public Function OpenEntry(ByVal entryID As ENTRYID, ByVal iid As Guid, ByVal flags As Integer, ByRef objType As MAPI.TYPE, ByRef unknown As IUnknown) As [Error]
            Dim id As String = System.Text.Encoding.UTF8.GetString(entryID.Bytes)
            If Not id.StartsWith("SMTP:") Then Return [Error].NotFound
            Dim user As New Dictionary(Of Tags, MapiTypes.Value)
            user(Tags.PR_ADDRTYPE) = New MapiTypes.MapiString("SMTP")
            user(Tags.PR_EMAIL_ADDRESS) = New MapiTypes.MapiString(id.Substring(5))
            objType = MAPI.TYPE.IndividualRecipient
            unknown = New IUnknown(user)
            Return [Error].Success
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    Public Class IMAPITable
        Private rows As Integer
        Friend Sub New(ByVal rows As Integer)
            Me.rows = rows
        End Sub
        Public Function GetRowCount(ByRef count As Integer) As [Error]
            count = rows
            Return [Error].Success
        End Function
        Public Sub Dispose()
        End Sub
    End Class

    Public Class IStream
        Public Shared ReadOnly IID As New Guid("0000000c-0000-0000-c000-000000000046")
        Private stream As Stream

        Private Sub New(ByVal stream As Stream)
            Me.stream = stream
        End Sub

        Public Shared Function FromIUnknown(ByVal unknown As IUnknown) As IStream
            Return New IStream(CType(unknown.Target, Stream))
        End Function

        Public Function Read(ByVal buffer As Byte(), ByVal count As UInteger, ByRef bytesRead As Integer) As [Error]
            bytesRead = stream.Read(buffer, 0, CInt(Math.Min(count, CUInt(buffer.Length))))
            Return [Error].Success
        End Function

        Public Sub Dispose()
            stream.Dispose()
        End Sub
    End Class

End Namespace
