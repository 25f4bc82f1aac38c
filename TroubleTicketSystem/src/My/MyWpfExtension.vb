' Supplies My.Application, My.Computer, My.User, My.Log and My.Windows for a WPF project, and is
' compiled only when the project's _MyType is not "Empty". Computer, User, Log and Windows are
' each held in a ThreadSafeObjectProvider and created on the first request, while Application is
' Application.Current cast to this program's Application class. Through the MyGroupCollection
' attribute, My.Windows exposes window properties that obtain instances via Create__Instance__,
' which builds a window only when none exists, and release them via Dispose__Instance__. A
' per-thread table of window types under construction lets Create__Instance__ reject access to a
' window from its own constructor.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider hands out an instance of its type, creating it on the first GetInstance
        ''' call.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of ApplicationServices.User)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Logging.Log)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.TroubleTicketSystem.Application
            Get
                ' CType throws InvalidCastException if Current is of another Application class and
                ' gives Nothing while no Application exists.
                Return CType(Global.System.Windows.Application.Current, Global.TroubleTicketSystem.Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to the windows of the entry assembly.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' This class is bound to the 'My.Windows' member object which provides strongly named instances of each window specified in the application.
        ''' </summary>
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' These overrides only forward to Object; EditorBrowsableState.Never keeps them out of
            ''' IntelliSense so My.Windows lists just its window members.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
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
            ''' Returns an existing instance unchanged; for Nothing it constructs a new T, so the
            ''' first read of a window builds it and later reads reuse it until Dispose__Instance__
            ''' clears the reference.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' T is already being constructed on this thread, so its constructor is
                        ' reaching itself through My.Windows; without this check each access would
                        ' start another constructor and recurse without end.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' Created lazily because a ThreadStatic field starts as Nothing on every
                        ' thread.
                        s_WindowBeingCreated = New Hashtable()
                    End If
                    ' The type is registered only while its constructor runs.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Runs even when the constructor throws, so a failed construction does not
                        ' make the next attempt look like re-entry.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function


            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                ' Only the caller's reference is cleared through ByRef; the next read of the
                ' property creates a fresh window.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' Set of window types whose constructor is currently running on this thread, keyed by
            ''' type with no values stored.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Hashtable
        End Class
    End Module

End Namespace

#End If
