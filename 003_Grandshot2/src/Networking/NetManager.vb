' Adapts the HLCom link to game events. The constructor makes this object Net's event driver, and
' the HLEvents members it implements turn incoming calls into NameRequestResponse, ChatReceived
' and ClientConnected events and cache the link state. A client announces that it has joined by
' sending HiMessage as an ordinary chat line.
Imports UDP.Networking
Imports UDP.Data

Namespace Networking
Public Class NetManager
    Implements HLEvents
    Public Net As New HLCom

#Region "Events"
    Public Event NameRequestResponse(ByVal Name As String, ByVal IsAvailable As Boolean)
    Public Event ChatReceived(ByVal Name As String, ByVal Text As String)
    Public Event ClientConnected(ByVal Name As String)
#End Region
#Region "Constants"
    Public Const HiMessage As String = "@_HITHERE"
#End Region
    Sub New()
        Net.EventDriver = Me
    End Sub
    Public Sub SendHiMessage() 'Send a msg to identify the client (State now should be InGame)
        Net.SendChat(HiMessage)
    End Sub

#Region "Interface IHLEvents"
    Private Sub ClientListReceived(ByVal List As UDP.Networking.ClientList) Implements UDP.Networking.HLEvents.ClientListReceived
    End Sub

    ''' <summary>
    ''' Starts as Disconnected and is updated only by StateChanged.
    ''' </summary>
    Private _LastState As HLState = UDP.Networking.HLState.Disconnected
    Private ReadOnly Property LastState() As HLState Implements HLEvents.LastState
        Get
            Return _LastState
        End Get
    End Property

    Private Sub MessageReceived(ByVal clientName As String, ByVal Client As UDP.Networking.Client, ByVal Data As UDP.Data.DataChunk) Implements UDP.Networking.HLEvents.MessageReceived
        ' Only Chat commands are handled; others are ignored.
        Select Case Data.Command
            Case DataCommand.Chat
                ' The chat payload is read as two strings in order: sender name, then text.
                Dim Who As String = Data.ReadString, _
                Text As String = Data.ReadString

                ' Any chat whose text is exactly HiMessage is reported as a connection instead of
                ' as chat.
                If Text = HiMessage Then
                    RaiseEvent ClientConnected(Who)
                    Exit Select
                End If

                RaiseEvent ChatReceived(Who, Text)
        End Select
    End Sub

    Private Sub OnNameRequestResponse(ByVal name As String, ByVal IsAvailable As Boolean) Implements UDP.Networking.HLEvents.NameRequestResponse
        RaiseEvent NameRequestResponse(name, IsAvailable)
    End Sub

    Private Sub StateChanged(ByVal NewState As UDP.Networking.HLState) Implements UDP.Networking.HLEvents.StateChanged
        _LastState = NewState
    End Sub
#End Region
End Class
End Namespace
