' Coordinates a shutdown signal between processes through a named auto-reset event in the Global
' namespace. One process calls CreateEventandWait, which creates the event, grants Synchronize and
' Modify rights to the Everyone group, and blocks until the event is signalled. Another process
' calls SetEventWaitHandle or its message-box variant, which opens the event by name and sets it.
' Both sides build the name through GetEventName, so they must pass the same application name.
Imports CR.Logging
Imports System.Threading
Imports System.Security.Principal
Imports System.Security.AccessControl
Public Class Events

    ''' <summary>
    ''' If the event already exists, created comes back False and the function returns Nothing after
    ''' logging. Otherwise it blocks on WaitOne with no timeout and, once signalled, returns the
    ''' handle it has already closed.
    ''' </summary>
    Public Shared Function CreateEventandWait(applicationName As String, ByRef created As Boolean, logger As LoggingClass) As EventWaitHandle
        Dim eventname = GetEventName(applicationName)

        logger.LogInDebug("creating waithandle " & eventname)

        Dim everyoneIdentity = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

        'Use the Everyone identity to allow any user account access 
        'to wait on and/or signal the named synchronization event.
        'For more information, see the AddAccessRule samples.

        Dim accessRule = New EventWaitHandleAccessRule(
           everyoneIdentity,
           EventWaitHandleRights.Synchronize Or EventWaitHandleRights.Modify,
           AccessControlType.Allow)

        Dim createSecurity = New EventWaitHandleSecurity()
        createSecurity.AddAccessRule(accessRule)

        Try

            'create the eventahndle
            Dim ev As EventWaitHandle = New EventWaitHandle(False, EventResetMode.AutoReset, eventname, created, createSecurity)

            If Not created Then


                logger.LogInDebug("not created " & eventname)
                ev.Close()
                Return Nothing

            End If

            logger.LogInDebug("created " & eventname & " and waiting")

            'just wait for the event and close the handle

            ev.WaitOne()
            ev.Close()


            Return ev


        Catch ex As Exception
            logger.LogException("CreateEvent " & eventname, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Signals the event the same way as SetEventWaitHandle, but reports through message boxes and
    ''' returns without the pause.
    ''' </summary>
    Public Shared Function SetEventWaitHandleMsgbox(applicationName As String) As Boolean


        Try

            Dim eventname = GetEventName(applicationName)

            MsgBox("attempting to open waithandle " & eventname)
            Dim ev = EventWaitHandle.OpenExisting(eventname)

            If ev IsNot Nothing Then


                ev.Set()
                ev.Close()
                MsgBox("ev was set")


                Return True

            End If

        Catch ex As Exception
            MsgBox("setEventWaitHandle " & ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' If no waiter has created the event, OpenExisting throws, and the catch turns that into a
    ''' False result.
    ''' </summary>
    Public Shared Function SetEventWaitHandle(applicationName As String, logger As LoggingClass) As Boolean


        Try

            Dim eventname = GetEventName(applicationName)

            logger.LogInDebug("attempting to open waithandle " & eventname)
            Dim ev = EventWaitHandle.OpenExisting(eventname)

            If ev IsNot Nothing Then
                logger.LogInDebug("ev was not nothing")

                ev.Set()
                ev.Close()
                logger.LogInDebug("ev was set")
                'sleep three seconds before returning
                Thread.Sleep(3000)

                Return True

            End If

        Catch ex As Exception
            logger.LogException("setEventWaitHandle", ex)
        End Try

        Return False
    End Function

    Private Shared Function GetEventName(applicationName As String) As String
        ' For the application name "MyApp" this gives "Global\MyApp Shutdown".
        Return "Global\" & applicationName & " Shutdown"
    End Function
End Class
