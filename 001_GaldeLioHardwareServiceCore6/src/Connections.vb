' Keeps the list of client connections and re-raises their hardware and service-terminating events
' through its own two events, so a listener can subscribe once instead of to each connection.
' AddConnection attaches the relaying handlers when it stores a connection, and RemoveConnection
' detaches them before dropping it. Both return False only when they catch and log an exception.
#Region "Imports"

Imports GaldeLio.Common6

Imports System.Xml.Serialization
Imports GaldeLio.Common6.Utils
Imports GaldeLio.Common6.MultiDestinationHandlers

#End Region

Public NotInheritable Class Connections

    Public Sub New()
    End Sub

#Region "DEVICE FIELDS & PROPERTIES"

    Public Event OnHardwareEvents(sender As Object, e As HardwareEventArgs)
    Public Event OnServiceTerminating(sender As Object, e As HardwareServerEventArgs)

#End Region

#Region "Public Fields"

    Private mConnections As New List(Of Connection)
    ''' <summary>
    ''' Returns the internal list itself, not a copy, so changes made through it bypass the handler
    ''' wiring done by AddConnection and RemoveConnection.
    ''' </summary>
    Public ReadOnly Property aah As List(Of Connection)
        Get
            Return mConnections
        End Get
    End Property

#End Region

#Region "Public Methods & Functions"

    Public Function AddConnection(ByRef connection As Connection) As Boolean
        '''<summary>
        '''Called when a client connects to the Server
        '''This creates a structure that will contain the Configuration information of the Hardware
        '''that the Server has access to.
        '''</summary>
        Call ___BRDebug.EnterMethod()

        Dim result As Boolean

        Try
            ' There is no duplicate check: adding the same connection twice lists it twice and
            ' attaches each handler twice, so its events are relayed twice.
            mConnections.Add(connection)
            AddHandler connection.OnHardwareEvents, AddressOf ClientHardwareEvents
            AddHandler connection.OnServiceTerminating, AddressOf ServiceTerminating
            result = True
        Catch ex As Exception
            Call ___BRDebug.Append("Error: " & ex.Message, DebugMode.Error, DebugIndent.None)
            result = False
        End Try

        Call ___BRDebug.ExitMethod()
        Return result

    End Function

    Public Function RemoveConnection(ByRef connection As Connection) As Boolean
        '''<summary>
        '''Remove a connection to the server 
        '''</summary>
        Call ___BRDebug.EnterMethod()

        Dim result As Boolean

        Try
            ' A Nothing connection is skipped and still reported as success, and a connection that
            ' is not in the list also returns True, because the result of List.Remove is ignored.
            If connection IsNot Nothing Then
                RemoveHandler connection.OnHardwareEvents, AddressOf ClientHardwareEvents
                RemoveHandler connection.OnServiceTerminating, AddressOf ServiceTerminating
                mConnections.Remove(connection)
            End If

            result = True
        Catch ex As Exception
            Call ___BRDebug.Append("Error: " & ex.Message, DebugMode.Error, DebugIndent.None)
            result = False
        End Try

        Call ___BRDebug.ExitMethod()
        Return result

    End Function

#End Region

#Region "Connection Object Private methods & functions"

    Public Sub ClientHardwareEvents(ByVal sender As Object, ByVal e As HardwareEventArgs)
        ' The original sender is passed on, so listeners see the Connection that raised the event,
        ' not this collection.
        RaiseEvent OnHardwareEvents(sender, e)
    End Sub

    Public Sub ServiceTerminating(ByVal sender As Object, ByVal e As HardwareServerEventArgs)
        RaiseEvent OnServiceTerminating(sender, e)
    End Sub

#End Region

End Class
