' Lets a hosting environment drive macro code: the host hands in a site, window title and window
' handle through the setters, then calls PushVBHostIntoLibrary so the Visual Basic runtime uses
' this object as its host. Startup then copies ten event-source objects and the DTE global from
' the site into EnvironmentEvents and _ApplicationObjects. Shutdown releases the site and clears
' those same members. SetSite must run before Startup, which calls m_pSite without a null check.
Imports System
Imports System.Windows.Forms
Imports Microsoft.Vsa
Imports Microsoft.VisualBasic

Public Class _Startup
    Implements Microsoft.VisualBasic.CompilerServices.IVbHost
    Implements IWin32Window

    Public m_pSite As Microsoft.Vsa.IVsaSite
    Public m_strTitle As String
    ''' <summary>
    ''' IntPtr.Zero means there is no parent window; GetParentWindow relies on this.
    ''' </summary>
    Public m_Handle As System.IntPtr
    Public m_VBHost As Microsoft.VisualBasic.CompilerServices.HostServices

    Sub SetSite(ByVal o As Microsoft.Vsa.IVsaSite)
        m_pSite = o
    End Sub

    Sub SetTitle(ByVal str As String)
        m_strTitle = str
    End Sub

    ''' <summary>
    ''' Widens the Integer into an IntPtr; for example, passing 0 yields IntPtr.Zero, which makes
    ''' GetParentWindow return Nothing.
    ''' </summary>
    Sub SetHandle(ByVal int As Integer)
        m_Handle = New System.IntPtr(int)
    End Sub

    Sub PushVBHostIntoLibrary()
        m_VBHost = New Microsoft.VisualBasic.CompilerServices.HostServices()
        ' The runtime's shared VBHost is set to this instance, not to the HostServices object
        ' stored in m_VBHost, so runtime dialogs query GetParentWindow and GetWindowTitle here.
        Microsoft.VisualBasic.CompilerServices.HostServices.VBHost = Me
    End Sub

    Public Function GetParentWindow() As System.Windows.Forms.IWin32Window _
      Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetParentWindow
        ' Returning Me lets the runtime use the Handle property as the dialog owner; Nothing means
        ' no owner.
        If m_Handle.Equals(System.IntPtr.Zero) = True Then
            Return Nothing
        Else
            Return Me
        End If
    End Function

    Public Function GetWindowTitle() As String _
        Implements Microsoft.VisualBasic.CompilerServices.IVbHost.GetWindowTitle
        Return m_strTitle
    End Function

    Public ReadOnly Property Handle() As System.IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_Handle
        End Get
    End Property

    Sub StartupHelper()

    End Sub
    Sub ShutdownHelper()

    End Sub

    'Sets up automation, and references to events
    Sub Startup()
        StartupHelper()

        Dim EventObj As Object
        ' Each lookup is keyed by the "EnvironmentEvents" source and an item name; when the site
        ' returns Nothing, the matching member keeps its previous value.
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DebuggerEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.DebuggerEvents = CType(EventObj, EnvDTE.DebuggerEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "MiscFilesEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.MiscFilesEvents = CType(EventObj, EnvDTE.ProjectItemsEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SolutionItemsEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.SolutionItemsEvents = CType(EventObj, EnvDTE.ProjectItemsEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "SelectionEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.SelectionEvents = CType(EventObj, EnvDTE.SelectionEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "OutputWindowEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.OutputWindowEvents = CType(EventObj, EnvDTE.OutputWindowEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "FindEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.FindEvents = CType(EventObj, EnvDTE.FindEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "TaskListEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.TaskListEvents = CType(EventObj, EnvDTE.TaskListEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "WindowEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.WindowEvents = CType(EventObj, EnvDTE.WindowEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DocumentEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.DocumentEvents = CType(EventObj, EnvDTE.DocumentEvents)
            EventObj = Nothing
        End If
        EventObj = m_pSite.GetEventSourceInstance("EnvironmentEvents", "DTEEvents")
        If EventObj IsNot Nothing Then
            EnvironmentEvents.DTEEvents = CType(EventObj, EnvDTE.DTEEvents)
            EventObj = Nothing
        End If

        ' CType passes Nothing through but throws InvalidCastException if the site returns an
        ' object that is not an _DTE.
        _ApplicationObjects.DTE = CType(m_pSite.GetGlobalInstance("DTE"), EnvDTE._DTE)
    End Sub

    Sub Shutdown()
        'Called on shutdown.
        If m_pSite IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(m_pSite) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pSite)
        End If
        ShutdownHelper()

        ' Remove event wiring to avoid memory leaks and dangling pointers
        EnvironmentEvents.DebuggerEvents = Nothing
        EnvironmentEvents.MiscFilesEvents = Nothing
        EnvironmentEvents.SolutionItemsEvents = Nothing
        EnvironmentEvents.SelectionEvents = Nothing
        EnvironmentEvents.OutputWindowEvents = Nothing
        EnvironmentEvents.FindEvents = Nothing
        EnvironmentEvents.TaskListEvents = Nothing
        EnvironmentEvents.WindowEvents = Nothing
        EnvironmentEvents.DocumentEvents = Nothing
        EnvironmentEvents.DTEEvents = Nothing

        _ApplicationObjects.DTE = Nothing

    End Sub

End Class
