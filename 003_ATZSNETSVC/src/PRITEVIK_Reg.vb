Imports Microsoft.Win32

''' <summary>
''' Registry helpers on HKEY_LOCAL_MACHINE and the event log, shared by the parts of the suite.
''' </summary>
Module PRITEVIK_Reg
    Public Const PRITEVIK_TITLE As String = "ATZ Server.NET"

    ''' <summary>
    ''' Returns the value under HKLM\sKey as text, or "" when the key or value is missing.
    ''' </summary>
    Public Function bGetRegValue(ByVal sKey As String, ByVal sValue As String) As String
        Try
            Using rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey)
                If rKey Is Nothing Then Return ""
                Dim oVal As Object = rKey.GetValue(sValue)
                If oVal Is Nothing Then Return ""
                Return oVal.ToString
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes sData under HKLM\sKey, creating the key when it is missing.
    ''' </summary>
    Public Function bSetRegValue(ByVal sKey As String, ByVal sValue As String, ByVal sData As String) As Boolean
        Try
            Using rKey As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
                rKey.SetValue(sValue, sData)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function CreateKey(ByVal sKey As String) As Boolean
        Try
            Registry.LocalMachine.CreateSubKey(sKey).Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DeleteValue(ByVal sKey As String, ByVal sValue As String) As Boolean
        Try
            Using rKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey, True)
                If rKey Is Nothing Then Return False
                rKey.DeleteValue(sValue, False)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function WriteToEventLog(ByVal Entry As String, ByVal AppName As String, Optional ByVal EventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal LogName As String = "Application") As Boolean
        Dim objEventLog As New EventLog

        Try
            'Register The App As An Event Source
            If Not EventLog.SourceExists(AppName) Then
                EventLog.CreateEventSource(AppName, LogName)
            End If
            objEventLog.Source = AppName
            objEventLog.WriteEntry(Entry, EventType)
            Return True

        Catch Ex As Exception
            Return False
        End Try
    End Function
End Module
