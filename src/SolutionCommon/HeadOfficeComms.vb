' Runs a low-priority background loop that, in each hour the schedule enables, walks the terminals
' reported by the comms manager. For each terminal it pushes the update package over the file
' transfer channel, sends the certificate when renewal is pending, and counts a licence for
' registered, ready terminals. Each pass is bounded by the configured interval, and any time left
' over is slept out. A separate routine sends the certificate to one terminal awaiting it, waits
' the retry delay if that fails, and releases a terminal semaphore slot in every case.
Imports Common, CloudProvider, SolutionComms
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Management
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class HeadOfficeComms

    Private _TerminalRegistry As TerminalRegistry
    Private _CertStore As CertificateStore
    Private _CloudClient As CloudProvider.CloudClient
    Private _Settings As SolutionComms.CommsSettings
    Private _CommsManager As SolutionComms.CommsManager

    Private Sub RunHOBusinessInsideLCSSApplication()
        Thread.CurrentThread.Priority = ThreadPriority.Lowest

        While Logger.IsRunning

            Dim startTime = DateTime.Now

            Try
                ' The schedule is indexed by the current hour. A value of "0" skips the whole
                ' pass, but the loop still sleeps for the rest of the interval.
                Dim hourSetting As String = CStr(_Settings.HourSchedule(DateTime.Now.Hour))

                If hourSetting <> "0" Then

                    Dim HOCommsList = New List(Of CComms)

                    If _CommsManager.GetTerminals(HOCommsList) Then

                        For Each TermComms As CComms In HOCommsList

                            If Not Logger.IsRunning Then
                                Exit For
                            End If

                            ' Stops the pass once it overruns the interval, so any remaining
                            ' terminals wait until the next pass.
                            If DateTime.Now > startTime.AddMilliseconds(_Settings.Interval) Then
                                Exit For
                            End If

                            Dim connection As SolutionComms.CommsConnection = _CommsManager.Connect(TermComms.Address, TermComms.Port)
                            Dim b() As Byte = _CertStore.GetCertificate(False)

                            Try
                                If _CommsManager.HasChannel(connection, CommsChannel.FileTransfer) Then
                                    ' The connection is closed before SendData, which takes the
                                    ' address and port rather than this connection. The Finally
                                    ' reconnects, so the later channel checks have a connection
                                    ' even if the send throws.
                                    connection.Close()
                                    Try
                                        Me.SendData(TermComms.Address, TermComms.Port, 0, _Settings.UpdatePackage.Length, _Settings.UpdatePackage, 0, "")
                                    Finally
                                        connection = _CommsManager.Connect(TermComms.Address, TermComms.Port)
                                    End Try
                                End If

                                If _CommsManager.HasChannel(connection, CommsChannel.Certificate) Then
                                    ' The certificate hash is recorded only when the status is
                                    ' renewal and the send succeeds.
                                    If connection.Status = ConnectionStatus.CertificateRenewal AndAlso _CommsManager.SendData(connection, 0, b.Length, b, 0) Then
                                        Me._TerminalRegistry.RecordCertificate(TermComms, ComputeCertificateHash(b))
                                    End If
                                    _CommsManager.ReleaseChannel(connection, CommsChannel.Certificate)
                                End If

                                If _CommsManager.HasChannel(connection, CommsChannel.Licence) AndAlso connection.Status = ConnectionStatus.Ready AndAlso _CloudClient.IsTerminalRegistered(TermComms) Then
                                    ' The lock serialises the increment of LicenceCount under the
                                    ' manager's SyncRoot.
                                    SyncLock _CommsManager.SyncRoot
                                        _CommsManager.LicenceCount += 1
                                    End SyncLock
                                    _CommsManager.ReleaseChannel(connection, CommsChannel.Licence)
                                End If
                            Finally
                                ' Runs even on exceptions, so each connection is closed and its
                                ' certificate bytes are cleared before the next terminal.
                                connection.Close()
                                _CertStore.Clear(b)
                            End Try

                        Next

                    End If

                End If

            Catch ex As Exception

                ' A failure is reported, and the remainder of that pass is abandoned. The outer
                ' loop carries on after the sleep.
                _Settings.ErrorHandler.Report(ex)

            End Try


            Dim endTime = DateTime.Now

            ' For example, with Interval 60000 and a pass taking 15000 ms, the loop sleeps for
            ' 45000 ms. An overrun pass starts the next one at once.
            If endTime < startTime.AddMilliseconds(_Settings.Interval) Then

                Dim interval As Integer = _Settings.Interval
                Dim duration = endTime.Subtract(startTime)

                Logger.Sleep(interval - CInt(duration.TotalMilliseconds))

            End If

        End While

    End Sub

    ''' <summary>
    ''' Takes an Object and casts it to CComms, so any other argument throws inside the outer Try,
    ''' which still releases the slot.
    ''' </summary>
    Private Sub SendCertificateToTerminal(ByVal TermComms As Object)
        Dim b() As Byte
        Dim response As Boolean

        ' The terminal slot is released however this ends, even when connecting, sending or
        ' verifying throws.
        Try
            Dim TCommsObj As SolutionComms.CComms = CType(TermComms, SolutionComms.CComms)
            Dim connection As SolutionComms.CommsConnection = _CommsManager.Connect(TCommsObj.Address, TCommsObj.Port)
            b = _CertStore.GetCertificate(False)

            ' Starts as True, so a terminal that is not awaiting a certificate, or a failed send,
            ' does not trigger the retry delay.
            response = True

            Try
                If connection.Status = ConnectionStatus.AwaitingCertificate AndAlso _CommsManager.SendData(connection, 0, b.Length, b, 0) Then
                    response = VerifyCertificateResponse(connection, b)
                End If
            Finally
                _CertStore.Clear(b)
                connection.Close()
            End Try

            If Not response Then
                ' The delay runs before the Finally, so the semaphore slot stays held while
                ' waiting.
                Logger.Sleep(_Settings.RetryDelay)
            End If
        Finally
            _CommsManager.TerminalSemaphore.Release()
        End Try

    End Sub

End Class
