' Everything up to the closing #End If compiles only when the _MyType constant is not "Empty", and
' it adds Application, Computer, User, Log and Windows to the My namespace. Application casts the
' running WPF Application object, while the other four come from module-level
' ThreadSafeObjectProvider fields through GetInstance. My.Windows returns a MyWindows object whose
' properties create a window of their type on first read, keep it in a public field and forget it
' when set to Nothing. Every creation goes through Create__Instance__, which uses a per-thread
' Hashtable to stop a window's constructor from reading its own property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider field backs exactly one property below, and those properties do nothing
        ''' but call GetInstance, so what a caller receives is whatever that provider yields.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' The window cache does not live in this module: it is held in the instance fields of the
        ''' MyWindows object this provider hands out.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.GenIO.Application
            Get
                ' CType of Nothing yields Nothing, so this returns Nothing when no WPF Application
                ' is running; if the running Application is of another class, the cast throws
                ' InvalidCastException.
                Return CType(Global.System.Windows.Application.Current, Global.GenIO.Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
       Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
       Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the Application Log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Unlike the four properties above, this one carries DebuggerHidden on its getter, so the
        ''' debugger steps over the provider call when stepping into My.Windows.
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
       ''' <summary>
       ''' Hidden from IntelliSense and NotInheritable. Its only state is the cached window fields
       ''' and the shared per-thread creation table.
       ''' </summary>
       <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
       Friend NotInheritable Class MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A non-Nothing argument is returned as is, so a window that was closed but still
                ' referenced keeps being returned until the property is set to Nothing.
                If instance Is Nothing Then
                    ' The table is created lazily, once per thread, on the first creation that
                    ' thread performs.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' This fires when a window's constructor reads its own property. The field
                        ' is still Nothing at that point, because the getter assigns only after
                        ' this function returns, so without this check the read would call New T()
                        ' again and recurse without end. Other window types may still be read from
                        ' the constructor.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else : s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The type is recorded while New T() runs, so a re-entrant request from
                    ' inside the constructor reaches the check above; it is removed once the
                    ' constructor has ended, so a later read can build a fresh window.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The Finally block runs after New T() finishes and before the value is
                        ' handed back, whether the constructor returns or throws.
                        Return New T()
                    Finally
                        ' Removing the key even when the constructor throws matters: otherwise the
                        ' type would stay marked on this thread, and every later read would hit
                        ' the InvalidOperationException instead of retrying construction.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else : Return instance
                End If
            End Function
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                ' A public parameterless constructor is the only way this class is built. It sets
                ' up no state, because every cache field starts as Nothing.
                MyBase.New()
            End Sub
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' Equals, GetHashCode and ToString defer to Object unchanged. They are overridden
                ' only so the EditorBrowsable Never attribute can hide them from IntelliSense.
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, so the re-entry check only catches a
            ''' property read made on the same thread that is running the constructor.
            ''' </summary>
            <Global.System.ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
           Public m_wndActions As wndActions
            Public Property wndActions() As wndActions
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Assigning the result back is what makes the cache work: Create__Instance__
                    ' cannot update the field itself.
                    m_wndActions = Create__Instance__(m_wndActions)
                    Return m_wndActions
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndActions)
                    ' Assigning the currently cached window, or assigning Nothing when nothing is
                    ' cached, returns here without any effect.
                    If value Is m_wndActions Then Return
                    ' Any other non-Nothing value is rejected. Example: with m_wndActions holding
                    ' window A, setting window B throws ArgumentException, while setting Nothing
                    ' reaches the next line.
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    ' Once the field is cleared, the next Get treats it as empty and builds a
                    ' fresh wndActions.
                    Dispose__Instance__(m_wndActions)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndCloud As wndCloud
            Public Property wndCloud() As wndCloud
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Same pattern as wndActions: the constructed wndCloud is stored back into the
                    ' public field before it is returned.
                    m_wndCloud = Create__Instance__(m_wndCloud)
                    Return m_wndCloud
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndCloud)
                    If value Is m_wndCloud Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndCloud)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndCredentials As wndCredentials
            Public Property wndCredentials() As wndCredentials
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' The first read constructs wndCredentials on the calling thread, inside the
                    ' per-thread guard described above.
                    m_wndCredentials = Create__Instance__(m_wndCredentials)
                    Return m_wndCredentials
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndCredentials)
                    If value Is m_wndCredentials Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndCredentials)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndMain As wndMain
            Public Property wndMain() As wndMain
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Because creation happens inside this getter, any exception thrown by the
                    ' wndMain constructor reaches the caller of this property, and the field stays
                    ' Nothing.
                    m_wndMain = Create__Instance__(m_wndMain)
                    Return m_wndMain
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndMain)
                    If value Is m_wndMain Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndMain)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndParameters As wndParameters
            Public Property wndParameters() As wndParameters
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Reading this property from within the wndParameters constructor throws
                    ' InvalidOperationException, because the field is not assigned until
                    ' construction finishes.
                    m_wndParameters = Create__Instance__(m_wndParameters)
                    Return m_wndParameters
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndParameters)
                    If value Is m_wndParameters Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndParameters)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndSCPUploader As ScpUploaderWindow
            Public Property wndSCPUploader() As ScpUploaderWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_wndSCPUploader = Create__Instance__(m_wndSCPUploader)
                    Return m_wndSCPUploader
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As ScpUploaderWindow)
                    If value Is m_wndSCPUploader Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndSCPUploader)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndSections As SectionsWindow
            Public Property wndSections() As SectionsWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_wndSections = Create__Instance__(m_wndSections)
                    Return m_wndSections
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As SectionsWindow)
                    If value Is m_wndSections Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndSections)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndSetup As wndSetup
            Public Property wndSetup() As wndSetup
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' On a later read the cached wndSetup comes back as is, even if it has been
                    ' closed in the meantime.
                    m_wndSetup = Create__Instance__(m_wndSetup)
                    Return m_wndSetup
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndSetup)
                    If value Is m_wndSetup Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndSetup)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndSplash As wndSplash
            Public Property wndSplash() As wndSplash
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' The setter below accepts only Nothing, so clearing this property is the way
                    ' to get a new wndSplash on the next read.
                    m_wndSplash = Create__Instance__(m_wndSplash)
                    Return m_wndSplash
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndSplash)
                    If value Is m_wndSplash Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndSplash)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndTerminal As wndTerminal
            Public Property wndTerminal() As wndTerminal
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Within one MyWindows object, repeated reads return the same wndTerminal
                    ' until the property is set to Nothing.
                    m_wndTerminal = Create__Instance__(m_wndTerminal)
                    Return m_wndTerminal
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndTerminal)
                    If value Is m_wndTerminal Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndTerminal)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndUploader As FirmwareUploadWindow
            Public Property wndUploader() As FirmwareUploadWindow
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_wndUploader = Create__Instance__(m_wndUploader)
                    Return m_wndUploader
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As FirmwareUploadWindow)
                    If value Is m_wndUploader Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndUploader)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndUsersManagement As wndUsersManagement
            Public Property wndUsersManagement() As wndUsersManagement
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' First access constructs wndUsersManagement and stores it back, following the
                    ' same lazy pattern.
                    m_wndUsersManagement = Create__Instance__(m_wndUsersManagement)
                    Return m_wndUsersManagement
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndUsersManagement)
                    If value Is m_wndUsersManagement Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_wndUsersManagement)
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_wndViews As wndViews
            Public Property wndViews() As wndViews
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    m_wndViews = Create__Instance__(m_wndViews)
                    Return m_wndViews
                End Get
                <Global.System.Diagnostics.DebuggerHidden()> _
                Set(ByVal value As wndViews)
                    If value Is m_wndViews Then Return
                    If value IsNot Nothing Then Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                    ' This is the last window property, and it behaves like every other: clearing
                    ' the field only drops the reference, and the next read constructs a new
                    ' wndViews.
                    Dispose__Instance__(m_wndViews)
                End Set
            End Property
        End Class
    End Module
End Namespace

#End If
