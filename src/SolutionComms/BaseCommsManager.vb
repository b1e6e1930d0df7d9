' Defines the state, importance, event and exit enums, plus a base class that holds a component's
' owner, state, timestamps and a mutex. The mutex has a counter that includes threads waiting on
' it as well as the thread holding it. Shutdown runs the StopComponent and ReleaseResources hooks
' in that order and then closes the mutex.
Option Explicit On
Option Strict On

#Region " Imports "

Imports System.Threading

#End Region

#Region " Component Status "

Public Enum ComponentState
    Stopped = 0
    Starting = 1
    Stopping = 2
    Running = 3
    TimeOut = 4
End Enum

#End Region

#Region " Component Importance "

Public Enum ComponentImportance
    None = 0
    Critical = 1
    NonCritical = 2
    Informational = 4
    Diagnostic = 8
End Enum

#End Region

#Region " Component Event "

Public Enum ComponentEvent
    None = 0
    Started = 1
    Stopped = 2
    Starting = 3
    Stopping = 4
    Running = 5
    TimedOut = 6
    HeartBeat = 7
    [Error] = 8
    Warning = 9
    Information = 10
    Restart = 11
End Enum

#End Region

#Region " Component Exit State "
Public Enum ExitState
    MainApplicationClosing
    ConfigurationError
End Enum
#End Region

''' <summary>Manager for the Class.</summary>
''' <remarks>This class forms the base class for all Satellite Managers, and as such contains all variables,
''' properties and methods that will be used by all deriving classes.</remarks>
Public Class BaseCommsManager

    Public Owner As CommsController = Nothing
    Public ComponentState As ComponentState = ComponentState.Stopped
    Public Importance As ComponentImportance = ComponentImportance.None
    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue, so a never-set timestamp reads as
    ''' that value rather than null.
    ''' </summary>
    Public LastHeartBeat As DateTime = Nothing
    Public LastUpdate As DateTime = Nothing
    Public m_lock As Mutex = New Mutex(False)
    ' Number of callers waiting for or holding the lock
    Public m_SyncState As Long = 0
    Public CreatedTime As DateTime = Nothing

    Public Sub New(ByVal ownerController As CommsController, ByVal initialState As ComponentState, ByVal importanceLevel As ComponentImportance)
        Owner = ownerController
        ComponentState = initialState
        Importance = importanceLevel
        CreatedTime = DateTime.Now
    End Sub

    Public Sub IncrementSyncCount()
        Interlocked.Increment(m_SyncState)
    End Sub

    Public Sub DecrementSyncCount()
        Interlocked.Decrement(m_SyncState)
    End Sub

    Public Function GetSyncCount() As Long
        Return Interlocked.Read(m_SyncState)
    End Function

    ''' <summary>
    ''' The count is raised before WaitOne blocks, so GetSyncCount also counts callers still
    ''' waiting; for example, one holder plus two blocked callers reads 3.
    ''' </summary>
    Public Sub AcquireLock()
        IncrementSyncCount()
        m_lock.WaitOne()
    End Sub

    ''' <summary>
    ''' Mutex ownership is per thread, so ReleaseMutex must run on the thread that called
    ''' AcquireLock. The count drops only after the release.
    ''' </summary>
    Public Sub ReleaseLock()
        m_lock.ReleaseMutex()
        DecrementSyncCount()
    End Sub

    Public Overridable Sub Shutdown(ByVal reason As ExitState)
        StopComponent()
        ReleaseResources()
        ' Once this runs, m_lock is Nothing, so AcquireLock and ReleaseLock must not be called
        ' after Shutdown.
        If m_lock IsNot Nothing Then
            m_lock.Close()
            m_lock = Nothing
        End If
    End Sub

    Public Overridable Sub StopComponent()
    End Sub

    Public Overridable Sub ReleaseResources()
    End Sub
End Class
