' Connects a scripting host to this project. The host hands in its site through SetSite, and
' Startup then reads each named event source from that site into the EnvironmentEvents fields,
' which connects their handlers, and fetches the global DTE. The class also implements IVbHost and
' IWin32Window, so that once PushVBHostIntoLibrary runs, the Visual Basic runtime takes its parent
' window and title from SetHandle and SetTitle. Shutdown releases the site and then hands off to
' ShutdownHelper, which releases each source and DTE in reverse order of acquisition.
Imports Microsoft.Vsa
Imports System.Windows.Forms
Imports EnvDTE

Public Class _Startup
    Implements Microsoft.VisualBasic.CompilerServices.IVbHost, System.Windows.Forms.IWin32Window

#Region "Fields"
    ''' <summary>
    ''' Startup dereferences this without checking it, so SetSite must be called before Startup.
    ''' </summary>
    Public m_pSite As IVsaSite
    Public m_strTitle As String
    ''' <summary>
    ''' IntPtr.Zero here means there is no parent window, and GetParentWindow then returns Nothing.
    ''' </summary>
    Public m_Handle As IntPtr
    Public m_VBHost As Microsoft.VisualBasic.CompilerServices.HostServices
#End Region

#Region "Interface Functions"
    Public Sub SetSite(ByVal o As Microsoft.Vsa.IVsaSite)
        m_pSite = o
    End Sub

    Public Sub SetTitle(ByVal str As String)
        m_strTitle = str
    End Sub

    ''' <summary>
    ''' The integer is widened to a pointer, so a value of 0 yields IntPtr.Zero and leaves the host
    ''' without a parent window.
    ''' </summary>
    Public Sub SetHandle(ByVal [int] As Integer)
        m_Handle = New System.IntPtr([int])
    End Sub

    Public Sub PushVBHostIntoLibrary()
        m_VBHost = New Microsoft.VisualBasic.CompilerServices.HostServices()
        ' The shared VBHost slot receives this object rather than m_VBHost, so the runtime's
        ' window queries come to GetParentWindow and GetWindowTitle below.
        Microsoft.VisualBasic.CompilerServices.HostServices.VBHost = Me
    End Sub

    Public Function GetParentWindow() As System.Windows.Forms.IWin32Window Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetParentWindow
        If m_Handle.Equals(IntPtr.Zero) Then
            Return Nothing
        End If
        ' Returning Me lets the Handle property supply m_Handle as the owner window.
        Return Me
    End Function

    Public Function GetWindowTitle() As String Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetWindowTitle
        Return m_strTitle
    End Function

    Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property

    ''' <summary>
    ''' Runs first in Startup, before any event source is fetched.
    ''' </summary>
    Public Sub StartupHelper()
    End Sub

    ''' <summary>
    ''' Each field is released as a COM object and then set to Nothing. Setting a WithEvents field
    ''' to Nothing detaches its Handles subscriptions, so no handler fires on a released object.
    ''' </summary>
    Public Sub ShutdownHelper()
        _Utility.ReleaseObject(EnvironmentEvents.DebuggerEvents)
        EnvironmentEvents.DebuggerEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.MiscFilesEvents)
        EnvironmentEvents.MiscFilesEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.SolutionItemsEvents)
        EnvironmentEvents.SolutionItemsEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.SolutionEvents)
        EnvironmentEvents.SolutionEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.BuildEvents)
        EnvironmentEvents.BuildEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.SelectionEvents)
        EnvironmentEvents.SelectionEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.OutputWindowEvents)
        EnvironmentEvents.OutputWindowEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.FindEvents)
        EnvironmentEvents.FindEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.TaskListEvents)
        EnvironmentEvents.TaskListEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.WindowEvents)
        EnvironmentEvents.WindowEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.DocumentEvents)
        EnvironmentEvents.DocumentEvents = Nothing
        _Utility.ReleaseObject(EnvironmentEvents.DTEEvents)
        EnvironmentEvents.DTEEvents = Nothing
        ' DTE goes last, mirroring Startup, which fetches it after all event sources.
        _Utility.ReleaseObject(_ApplicationObjects.DTE)
        _ApplicationObjects.DTE = Nothing
    End Sub

    ''' <summary>
    ''' Each source is requested by module name and field name. If the site returns Nothing, the
    ''' field keeps its old value, so that group's handlers stay unattached.
    ''' </summary>
    Public Sub Startup()
        StartupHelper()
        Dim o As Object
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DebuggerEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.DebuggerEvents = CType(o, EnvDTE.DebuggerEvents)
            ' Clearing the local drops this reference before o is reused for the next fetch.
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "MiscFilesEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.MiscFilesEvents = CType(o, EnvDTE.ProjectItemsEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionItemsEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.SolutionItemsEvents = CType(o, EnvDTE.ProjectItemsEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.SolutionEvents = CType(o, EnvDTE.SolutionEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "BuildEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.BuildEvents = CType(o, EnvDTE.BuildEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SelectionEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.SelectionEvents = CType(o, EnvDTE.SelectionEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "OutputWindowEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.OutputWindowEvents = CType(o, EnvDTE.OutputWindowEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "FindEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.FindEvents = CType(o, EnvDTE.FindEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "TaskListEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.TaskListEvents = CType(o, EnvDTE.TaskListEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "WindowEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.WindowEvents = CType(o, EnvDTE.WindowEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DocumentEvents")
        If Not (o Is Nothing) Then
            ' This assignment is what enables the DocumentSaved handler in EnvironmentEvents.
            EnvironmentEvents.DocumentEvents = CType(o, EnvDTE.DocumentEvents)
            o = Nothing
        End If
        o = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DTEEvents")
        If Not (o Is Nothing) Then
            EnvironmentEvents.DTEEvents = CType(o, EnvDTE.DTEEvents)
            o = Nothing
        End If
        _ApplicationObjects.DTE = CType(m_pSite.GetGlobalInstance("DTE"), EnvDTE._DTE)
    End Sub

    Public Sub Shutdown()
        ' The site is released before the event sources, so nothing fetched from it may follow
        ' this call.
        _Utility.ReleaseObject(m_pSite)
        m_pSite = Nothing
        ShutdownHelper()
    End Sub
#End Region
End Class
