' Manages server components over WMI through late-bound scripting objects. The constructor stores
' the credentials and connects at once, keeping the services connection and the manager class
' object that every later call relies on. Listing runs a WQL query on the component class. Query,
' start and stop each build an input-parameter instance from the manager class method, fill in
' name, server and type, and invoke it with ExecMethod. Restart chains stop, once-a-second state
' polling, start and polling again, and returns 0 on success or 1 otherwise.
Imports PelbeFen: Imports VellaRix
Public Class SmsComponentManager

#Region "Variables"
    ''' <summary>
    ''' These class names are used both in the WQL text and as the target of Get and ExecMethod, so
    ''' they must match the server's class names exactly.
    ''' </summary>
    Private ReadOnly _smsComponentClass As Object = "SMSComponent"
    Private ReadOnly _smsComponentManagerClass As Object = "SMSComponentManager"
    ''' <summary>
    ''' Set only by Connect; it supplies the input-parameter definitions for every method call, so
    ''' it must not be replaced with an unrelated object.
    ''' </summary>
    Private _ComponentManager As Object = Nothing
    Private _Password As String = String.Empty
    Private _ServerName As String = String.Empty
    Private _SmsComponent As SmsComponent
    Private _SwbemServices As Object = Nothing
    Private _Username As String = String.Empty
#End Region

#Region "Properties"
    Public Property ComponentManager As Object
        Get
            Return _ComponentManager
        End Get
        Set(value As Object)
            _ComponentManager = value
        End Set
    End Property
    Public ReadOnly Property Password As String
        Get
            Return _Password
        End Get
    End Property
    Public ReadOnly Property ServerName As String
        Get
            Return _ServerName
        End Get
    End Property
    Public Property SmsComponent As SmsComponent
        Get
            Return _SmsComponent
        End Get
        Set(value As SmsComponent)
            _SmsComponent = value
        End Set
    End Property
    Public Property SwbemServices As Object
        Get
            Return _SwbemServices
        End Get
        Set(value As Object)
            _SwbemServices = value
        End Set
    End Property
    Public ReadOnly Property Username As String
        Get
            Return _Username
        End Get
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Connects inside the constructor, so a failed connection throws and no instance is returned;
    ''' an empty username is passed through to ConnectServer unchanged.
    ''' </summary>
    Public Sub New(remoteComputerName As String, Optional username As String = "", Optional password As String = "")
        _ServerName = remoteComputerName
        _Username = username
        _Password = password
        Connect()
    End Sub
#End Region

#Region "Methods"
#Region "Public"

#Region "Status"
    ''' <summary>
    ''' Copies five properties of each returned row into a new SmsComponent; a query with no rows
    ''' gives an empty list.
    ''' </summary>
    Public Function GetComponents() As List(Of SmsComponent)
        Dim componentList = New List(Of SmsComponent)
        Dim result As Object = Nothing

        Dim query = String.Format("SELECT ComponentName, ComponentType, ControlsAccepted, ServerName, SiteCode FROM {0}", _smsComponentClass)
        result = SwbemServices.ExecQuery(query)

        For Each obj As Object In result
            componentList.Add(New SmsComponent(obj.ComponentName, obj.ComponentType, obj.ControlsAccepted, obj.ServerName, obj.SiteCode))
        Next

        Return componentList
    End Function
    ''' <summary>
    ''' Never throws. If ExecMethod fails, or its Result cannot be parsed into the enum, the error
    ''' is logged and Unknown is returned.
    ''' </summary>
    Public Function QueryComponent(smsComponent As SmsComponent) As Enums.SmsComponentState
        Dim componentState = Enums.SmsComponentState.Unknown
        Dim methodResult As Object = Nothing
        Dim methodParams As Object = Nothing

        Dim queryMethod = "Query"
        methodParams = ComponentManager.Methods_(queryMethod).inParameters.SpawnInstance_()
        methodParams.ComponentName = smsComponent.ComponentName.ToString()
        methodParams.ServerName = smsComponent.ServerName
        methodParams.ComponentType = smsComponent.ComponentType

        Try
            methodResult = SwbemServices.ExecMethod(_smsComponentManagerClass, queryMethod, methodParams)

            ' The inner Try is separate so that its log entry can include the raw Result, which
            ' exists only when ExecMethod succeeded.
            Try
                componentState = [Enum].Parse(GetType(Enums.SmsComponentState), methodResult.Result)
            Catch ex As Exception
                Logger.WriteException($"while querying for component state. [Component: {smsComponent}]. Unknown component state: {methodResult.Result}", ex, Logger.Severity.Errors, "")
            End Try
        Catch ex As Exception
            Logger.WriteException($"while querying for component state. [Component: {smsComponent}]", ex, Logger.Severity.Errors, "")
        End Try

        Return componentState
    End Function
    Public Function RestartComponent(smsComponent As SmsComponent) As Integer
        Dim callAgain As Boolean = True
        Dim ComponentStopped As Boolean = False
        Dim countdown As Integer = 0

        If StopComponent(smsComponent) = 0 Then
            ' Polls once a second while the state reads Paused or Stopped; any other state ends
            ' the loop. Unknown aborts the restart, and the `<= 120` test allows up to 121 polls.
            Do While ComponentStopped = False AndAlso (callAgain = True AndAlso countdown <= 120)
                Dim componentState = QueryComponent(smsComponent)
                callAgain = componentState = Enums.SmsComponentState.Paused OrElse componentState = Enums.SmsComponentState.Stopped
                ComponentStopped = componentState = Enums.SmsComponentState.Unknown
                countdown += 1

                Threading.Thread.Sleep(1000)
            Loop

            ' AndAlso evaluates left to right, so Start is issued before countdown is checked.
            ' After a first wait that reached 120, Start still runs but the method returns 1. For
            ' example, a loop that ends after 3 polls leaves countdown at 3, which passes.
            If ComponentStopped = False AndAlso StartComponent(smsComponent) = 0 AndAlso countdown < 120 Then
                countdown = 0
                callAgain = True

                ' Waits while the state is Deleted or Activating. Unknown ends this loop early,
                ' and countdown is then below 120, so that case returns 0.
                Do While ComponentStopped = False AndAlso (callAgain = True AndAlso countdown < 120)
                    Dim componentState = QueryComponent(smsComponent)
                    callAgain = componentState = Enums.SmsComponentState.Deleted OrElse componentState = Enums.SmsComponentState.Activating
                    ComponentStopped = componentState = Enums.SmsComponentState.Unknown
                    countdown += 1

                    Threading.Thread.Sleep(1000)
                Loop

                If countdown < 120 Then
                    Return 0
                End If
            End If
        End If

        ' Reached when Stop returns nonzero, Unknown appears during the first wait, Start returns
        ' nonzero, or either wait runs to 120 polls.
        Return 1
    End Function
    Public Function StartComponent(smsComponent As SmsComponent) As Integer
        Return ExecuteMethod("Start", smsComponent)
    End Function
    Public Function StopComponent(smsComponent As SmsComponent) As Integer
        Return ExecuteMethod("Stop", smsComponent)
    End Function
#End Region
#End Region

#Region "Private"
    Private Sub Connect()
        Logger.Write($"{My.Resources.Resources.Debug_ConnectingToServer} [{ServerName}]", Logger.Severity.Debug)

        Dim locator As Object = CreateObject("WbemScripting.SWbemLocator")
        ' Level 6 is WMI packet privacy, which requests encryption of the connection's traffic.
        locator.Security_.AuthenticationLevel = 6

        If Not String.IsNullOrEmpty(Username) Then
            Logger.Write($"Username={Username}{If(Not String.IsNullOrEmpty(Password), " and provided password", " and no password")}", Logger.Severity.Debug)
        Else
            Logger.Write("Using SYSTEM account", Logger.Severity.Debug)
        End If

        ' Connects to the root\default namespace; empty credentials are passed through as given.
        Dim result As Object = locator.ConnectServer(ServerName, "root\default", Username, Password)

        If result Is Nothing Then
            Logger.Write(My.Resources.Resources.Err_SccmServicesReturnsNothing, Logger.Severity.Errors)
            Throw New Exception(My.Resources.Resources.Err_SccmServicesReturnsNothing)
        End If

        SwbemServices = result
        ' Fetches the manager class definition, whose Methods_ collection later supplies the input
        ' parameters.
        ComponentManager = result.Get(_smsComponentManagerClass)

        Logger.Write($"{My.Resources.Resources.Info_SuccessfullyConnected} [ServerName: {ServerName}]", Logger.Severity.Information)
    End Sub
    ''' <summary>
    ''' Returns 1 if Result cannot be converted to Integer. Errors from ExecMethod itself are not
    ''' caught here and reach the caller, and the catch reads Result again while logging.
    ''' </summary>
    Private Function ExecuteMethod(methodName As String, smsComponent As SmsComponent) As Integer
        Dim returnValue As Integer = 1
        Dim methodParams As Object = Nothing
        methodParams = ComponentManager.Methods_(methodName).inParameters.SpawnInstance_()
        methodParams.ComponentName = smsComponent.ComponentName.ToString()
        methodParams.ServerName = smsComponent.ServerName
        methodParams.ComponentType = smsComponent.ComponentType

        Dim executeResult = SwbemServices.ExecMethod(_smsComponentManagerClass, methodName, methodParams)

        Try
            returnValue = executeResult.Result
        Catch ex As Exception
            Logger.WriteException($"while executing the method {methodName} [ReturnValue: {executeResult.Result}]", ex, Logger.Severity.Errors, "")
        End Try

        Return returnValue
    End Function
#End Region
#End Region

End Class
