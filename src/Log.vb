' Appends timestamped lines to one text file per day under a LogFiles folder beneath an
' application path, with each log type mapped through a shared Hashtable to a file-name suffix.
' Add checks its input, takes the time and, under a shared lock, calls LogFileItem. LogFileItem
' builds the file name through GetLogFileName, which fills the table on first use through
' InitLogFiles, and writes one pipe-separated line. ClearOldLogFiles creates the folder and hands
' each registered suffix to Utilities for pruning. A nested class sends a message as a single
' ASCII UDP datagram to an IPv4 address under its own lock.
Imports System.Threading
Imports System.Security.Permissions

Namespace EFTConnectV3
Public Class Log

    ''' <summary>
    ''' Backing field for LogToIP; it starts empty and is only stored and returned here.
    ''' </summary>
    Private Shared m_szLogToIP As String = String.Empty

    Private Class cLogFileType

        Private m_szFileName As String
        Private m_eLogID As eLogType

        Public ReadOnly Property FileName() As String
            Get
                ' Callers always get a string, even if the entry was built with Nothing.
                If m_szFileName Is Nothing Then
                    Return String.Empty
                Else
                    Return (m_szFileName)
                End If
            End Get
        End Property


        Public Sub New(ByVal szFileName As String, ByVal eLogfileType As eLogType)


            m_szFileName = szFileName
            m_eLogID = eLogfileType

        End Sub

    End Class


    ''' <summary>
    ''' Maps each eLogType to its cLogFileType and is shared by every caller. InitLogFiles adds to
    ''' it under m_objLock.
    ''' </summary>
    Private Shared m_arrLogFiles As New Hashtable
    ''' <summary>
    ''' Serializes both file writes and table setup. SyncLock is reentrant, so InitLogFiles can take
    ''' it again while Add already holds it without deadlocking.
    ''' </summary>
    Private Shared ReadOnly m_objLock As Object = New Object
    ''' <summary>
    ''' A separate lock, so UDP sends queue only behind each other and never behind file writes.
    ''' </summary>
    Private Shared ReadOnly m_objIPLock As Object = New Object

    Private Class cLogToIP


        Private m_szMessage As String
        Private m_szIP As String


        ''' <summary>
        ''' Returns True only when SendTo reports a positive byte count. A failure to encode, create
        ''' the socket, parse the address or send leaves the total at zero, so the result is False.
        ''' </summary>
        Private Function DataTransmit(ByVal szText As String, ByVal IP As String) As Boolean

            Dim Socket As System.Net.Sockets.Socket
            Dim arrBytesToSend() As Byte
            Dim nTotalBytesSent As Integer = 0
            Dim nSent As Integer
            Dim nPort As Integer = 6000 ' port must match server side
            Dim objEndPoint As System.Net.IPEndPoint
            Dim nAttempts As Integer = 6001

            Try
                ' ASCIIEncoding turns non-ASCII characters into '?'. A Nothing string throws here,
                ' is caught and leads to no send.
                arrBytesToSend = ConvertStringToByteArray(szText)
            Catch ex As Exception
                arrBytesToSend = Nothing
            End Try

            If Not arrBytesToSend Is Nothing Then
                Try
                    Socket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
                    Socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveTimeout, 2000) 'for receiveing
                    Socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendTimeout, 2000) 'for sending
                Catch ex As Exception
                    Socket = Nothing
                End Try

                If Not Socket Is Nothing Then

                    If nAttempts > 0 Then

                        Socket.EnableBroadcast = True
                        Socket.SendBufferSize = 65010
                        Socket.ReceiveBufferSize = 65010

                        Try
                            Dim permSocket As New Net.SocketPermission(PermissionState.Unrestricted)
                            permSocket.Demand()
                        Catch ex As Exception

                        End Try

                        Try
                            ' IPAddress.Parse throws on text that is not an address; the catch
                            ' leaves the endpoint Nothing and skips the send.
                            objEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP), nPort)
                        Catch ex As Exception
                            objEndPoint = Nothing
                        End Try

                        If Not objEndPoint Is Nothing Then

                            Try
                                nSent = Socket.SendTo(arrBytesToSend, 0, arrBytesToSend.Length(), Net.Sockets.SocketFlags.None, objEndPoint)
                            Catch ex As Exception
                                ' A negative sentinel fails the positive check below, so a
                                ' throwing send counts as nothing sent.
                                nSent = -99
                            End Try


                            If nSent > 0 Then
                                nTotalBytesSent += nSent
                            End If


                        End If
                    End If

                    Try
                        ' The socket is closed whether or not the send worked.
                        Socket.Close()
                    Catch ex As Exception

                    End Try

                End If

            End If

            If nTotalBytesSent > 0 Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Sub New(ByVal szMessage As String, ByVal szIP As String)
            m_szMessage = szMessage
            m_szIP = szIP
        End Sub

        ''' <summary>
        ''' Runs the send on the calling thread and returns after it finishes.
        ''' </summary>
        Public Sub Start()
            DoWork()
        End Sub

        Private Sub DoWork()

            SyncLock m_objIPLock
                Try
                    DataTransmit(m_szMessage, m_szIP)
                Catch ex As Exception

                End Try
            End SyncLock

        End Sub

    End Class

    ''' <summary>
    ''' eNONE has no table entry, and Add returns at once for it.
    ''' </summary>
    Public Enum eLogType As Byte
        eNONE = 0
        eEFTConnectV3 = 1
    End Enum


    Public Shared Property LogToIP() As String
        Get
            Return m_szLogToIP
        End Get
        Set(ByVal value As String)
            m_szLogToIP = value
        End Set
    End Property


    ''' <summary>
    ''' szAppPath is joined directly to "LogFiles", so it must already end with a path separator.
    ''' </summary>
    Public Shared Sub ClearOldLogFiles(ByVal szAppPath As String)

        Dim eNext As IDictionaryEnumerator
        Dim objItem As DictionaryEntry
        Dim objLogFile As cLogFileType
        Dim szFilter As String

        Utilities.CreateFolder(szAppPath & "LogFiles")
        Call InitLogFiles()

        eNext = m_arrLogFiles.GetEnumerator()
        While eNext.MoveNext
            objItem = CType(eNext.Current, DictionaryEntry)
            objLogFile = CType(objItem.Value, cLogFileType)
            ' For the one registered type the filter is "*EFTConnectV3.Log", which matches every
            ' daily file such as yyyyMMddEFTConnectV3.Log.
            szFilter = "*" & objLogFile.FileName & ".Log"
            Call Utilities.DeleteFilesFromFolder(szAppPath & "LogFiles\", szFilter, 40)
        End While

    End Sub


    Private Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (New System.Text.ASCIIEncoding).GetBytes(stringToConvert)
    End Function


    ''' <summary>
    ''' Returns the suffix for a registered type, or an empty string otherwise, so eNONE would
    ''' produce a name of just the date plus ".Log".
    ''' </summary>
    Private Shared Function GetLogFileName(ByVal eLogFile As eLogType) As String

        Dim objLogFile As cLogFileType = Nothing

        Call InitLogFiles()
        If m_arrLogFiles.ContainsKey(eLogFile) = True Then
            objLogFile = CType(m_arrLogFiles(eLogFile), cLogFileType)
        End If
        If Not objLogFile Is Nothing Then
            Return (objLogFile.FileName())
        End If

        Return (String.Empty)

    End Function


    Private Shared Sub LogFileItem(ByVal szAppPath As String, ByVal dtDate As DateTime, ByVal szMessage As String, ByVal eLogFile As eLogType)

        Dim oWriter As IO.StreamWriter = Nothing
        Dim szFileName As String = String.Empty
        Dim szLogItem As String = String.Empty
        Dim nThreadID As Integer = Thread.CurrentThread.ManagedThreadId

        ' Month and day are padded to two digits, so month 3, day 7 gives "0307" between the year
        ' and the suffix.
        szFileName = CStr(dtDate.Year) & dtDate.Month.ToString().PadLeft(2, "0"c) & dtDate.Day.ToString().PadLeft(2, "0"c) & Log.GetLogFileName(eLogFile) & ".Log"

        Try
            ' Opens in append mode, so every call that day adds to the same file. If the folder is
            ' missing or the file is locked, the entry is silently dropped.
            oWriter = New IO.StreamWriter(szAppPath & "LogFiles\" & szFileName, True, System.Text.Encoding.Default)
        Catch ex As Exception
            oWriter = Nothing
        End Try

        If Not oWriter Is Nothing Then
            Using oWriter
                szLogItem &= dtDate.ToShortDateString() & "|"
                ' The hour is in 24-hour form, and milliseconds are padded to four digits, so 45
                ' ms becomes "0045".
                szLogItem &= dtDate.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDate.Minute.ToString().PadLeft(2, "0"c) & ":" & dtDate.Second.ToString().PadLeft(2, "0"c) & "." & dtDate.Millisecond.ToString().PadLeft(4, "0"c) & "|"
                ' Padding the thread ID to ten digits keeps the columns aligned across threads.
                szLogItem &= nThreadID.ToString().PadLeft(10, "0"c) & "|"
                szLogItem &= szMessage
                Try
                    oWriter.WriteLine(szLogItem)
                Catch ex As Exception
                End Try
            End Using ' automatically disposes StreamWriter
            oWriter = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Returns silently for eNONE, an empty or Nothing path, or an empty message. The time is taken
    ''' before waiting on the lock, so it records when the call was made.
    ''' </summary>
    Public Shared Sub Add(ByVal szAppPath As String, ByVal eLogFile As eLogType, ByVal szMessage As String)

        Dim dtDate As DateTime

        'log into file 
        If eLogFile = eLogType.eNONE Then Exit Sub
        If szAppPath Is Nothing OrElse szAppPath.Length = 0 Then Exit Sub
        If szMessage Is Nothing OrElse szMessage.Length = 0 Then Exit Sub

        dtDate = DateTime.Now

        ' One writer at a time, so lines from concurrent threads never interleave inside a file.
        SyncLock m_objLock
            Try
                Log.LogFileItem(szAppPath, dtDate, szMessage, eLogFile)
            Catch ex As Exception

            End Try
        End SyncLock

    End Sub

    Private Shared Sub AddLogFile(ByVal szFileName As String, ByVal eType As eLogType)
        ' A duplicate type is ignored, so the first registration wins.
        If m_arrLogFiles.ContainsKey(eType) = False Then
            Call m_arrLogFiles.Add(eType, New cLogFileType(szFileName, eType))
        End If
    End Sub

    Public Shared Sub InitLogFiles()

        ' The table is filled only while it is empty, so repeated calls are cheap. The lock keeps
        ' two first calls at once from both adding.
        SyncLock m_objLock
            If m_arrLogFiles.Count = 0 Then
                AddLogFile("EFTConnectV3", eLogType.eEFTConnectV3)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' All members are shared; creating an instance only makes sure the table is filled.
    ''' </summary>
    Sub New()
        InitLogFiles()
    End Sub

End Class
End Namespace
