Imports System.ServiceModel

Namespace ClickatellProxy
    ''' <summary>The two operations of Clickatell's SOAP API that the plug-in calls.</summary>
    <ServiceContract>
    Public Interface PushServerWSPortType
        ''' <summary>
        ''' The reply comes back as plain text rather than a typed result, so the caller has to
        ''' parse it to tell success from failure.
        ''' </summary>
        <OperationContract> Function auth(api_id As Integer, user As String, password As String) As String

        <OperationContract> Function sendmsg(session_id As String, api_id As Integer, user As String, password As String, [to] As String(), from As String, text As String,
                                             concat As Integer, deliv_ack As Integer, callback As Integer, deliv_time As Integer, max_credits As Integer, req_feat As Integer,
                                             queue As Integer, escalate As Integer, mo As Integer, cliMsgId As String, unicode As Integer, msg_type As String,
                                             udh As String, data As String, validity As Integer) As String()
    End Interface

    ''' <summary>
    ''' This client has no default constructor, so the caller must supply both the binding and the
    ''' endpoint address; ClientBase creates the channel and opens it on first use.
    ''' </summary>
    Public Class PushServerWSPortTypeClient
        Inherits ClientBase(Of PushServerWSPortType)
        Implements PushServerWSPortType

        Public Sub New(binding As Channels.Binding, remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function auth(api_id As Integer, user As String, password As String) As String Implements PushServerWSPortType.auth
            Return Channel.auth(api_id, user, password)
        End Function

        Public Function sendmsg(session_id As String, api_id As Integer, user As String, password As String, [to] As String(), from As String, text As String,
                                concat As Integer, deliv_ack As Integer, callback As Integer, deliv_time As Integer, max_credits As Integer, req_feat As Integer,
                                queue As Integer, escalate As Integer, mo As Integer, cliMsgId As String, unicode As Integer, msg_type As String,
                                udh As String, data As String, validity As Integer) As String() Implements PushServerWSPortType.sendmsg
            Return Channel.sendmsg(session_id, api_id, user, password, [to], from, text, concat, deliv_ack, callback, deliv_time, max_credits,
                                   req_feat, queue, escalate, mo, cliMsgId, unicode, msg_type, udh, data, validity)
        End Function
    End Class
End Namespace
