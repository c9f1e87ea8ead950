Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Permissions

''' <summary>
''' Represents a set of methods for creating instances of the provider's implementation of the data source classes.
''' </summary>
Friend NotInheritable Class SqliteFactory
	Inherits DbProviderFactory
	Implements IDisposable
	Implements IServiceProvider

	''' <summary>
	''' Flag used to mark whether the instance has been disposed.
	''' </summary>
	Private isDisposed As Boolean

	''' <summary>
	''' Represents the singleton instance of the factory class.
	''' </summary>
	Public Shared ReadOnly Instance As New SqliteFactory()

	''' <summary>
	''' Represents the generic name of the type just to avoid unnecessary duplication.
	''' </summary>
	Private Shared ReadOnly GenericName As String = StringResolver.Lookup(-2107945586)

	''' <summary>
	''' Flags used when resolving the specific type information through .NET reflection.
	''' </summary>
	Private Shared ReadOnly ResolveFlags As BindingFlags = BindingFlags.[Static] Or BindingFlags.NonPublic

	''' <summary>
	''' Reference to the specific type that implements the inherited abstract factory.
	''' </summary>
	Private Shared ProviderType As Type

	''' <summary>
	''' Reference to the service instance that is implemented by the retrieved type.
	''' </summary>
	Private Shared ServiceInstance As Object

	''' <summary>
	''' Initializes the factory by resolving the specific type information through .NET reflection.
	''' </summary>
	Shared Sub New()
		' Shared field initializers, including Instance, run before this body, so the singleton
		' exists before ResolveType runs.
		ResolveType()
	End Sub

	''' <summary>
	''' Releases the instance.
	''' </summary>
	Public Sub Dispose() _
	Implements IDisposable.Dispose
		' Instance is shared, so disposing it makes every Create and Subscribe call on the
		' singleton throw ObjectDisposedException for all callers.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Verifies the state of the instance before allowing access to its members.
	''' </summary>
	Private Sub VerifyDisposed()
		If isDisposed Then Throw New ObjectDisposedException(GetType(SqliteFactory).Name)
	End Sub

	''' <summary>
	''' Provides the actual proces of disposing of allocated resources.
	''' </summary>
	''' <param name="disposing">A value indicating whether the object is being disposed or finalized.</param>
	Private Sub Dispose(disposing As Boolean)
		If Not isDisposed Then
			' Only the flag changes; repeated calls and the finalizer path do nothing further.
			isDisposed = True
		End If
	End Sub

	''' <summary>
	''' Finalizes the object by calling the Dispose method.
	''' </summary>
	Protected Overrides Sub Finalize()
		Try
			Dispose(False)
		Finally
			MyBase.Finalize()
		End Try
	End Sub

	Public Sub Subscribe(listener As boo)
		' Every public member checks disposal first, so nothing reaches SqliteLogging after
		' Dispose.
		VerifyDisposed()
		SqliteLogging.Subscribe(listener)
	End Sub

	Public Sub Unsubscribe(listener As boo)
		VerifyDisposed()
		SqliteLogging.Unsubscribe(listener)
	End Sub

	''' <summary>
	''' Specifies a command object for the data provider.
	''' </summary>
	''' <returns>A command object.</returns>
	Public Overrides Function CreateCommand() As DbCommand
		VerifyDisposed()
		Return New SqliteCommand()
	End Function

	''' <summary>
	''' Specifies a command builder object for the data provider.
	''' </summary>
	''' <returns>A command builder object.</returns>
	Public Overrides Function CreateCommandBuilder() As DbCommandBuilder
		VerifyDisposed()
		Return New SqliteCommandBuilder()
	End Function

	''' <summary>
	''' Specifies a connection object for the data provider.
	''' </summary>
	''' <returns>A connection object.</returns>
	Public Overrides Function CreateConnection() As DbConnection
		VerifyDisposed()
		Return New Connection2()
	End Function

	''' <summary>
	''' Specifies a connection string builder object for the data provider.
	''' </summary>
	''' <returns>A connection string builder object.</returns>
	Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
		VerifyDisposed()
		Return New gp()
	End Function

	''' <summary>
	''' Specifies a data adapter object for the data provider.
	''' </summary>
	''' <returns>A data adapter object.</returns>
	Public Overrides Function CreateDataAdapter() As DbDataAdapter
		VerifyDisposed()
		Return New SqliteDataAdapter()
	End Function

	''' <summary>
	''' Specifies a parameter object for the data provider.
	''' </summary>
	''' <returns>A parameter object.</returns>
	Public Overrides Function CreateParameter() As DbParameter
		VerifyDisposed()
		Return New SqliteParameter()
	End Function

	''' <summary>
	''' Initializes the native layer and the logging for this factory.
	''' </summary>
	Friend Shared Sub InitializeLogging()
		' The native layer is set up before logging is initialized.
		NativeMethods2.mhk()
		SqliteLogging.Initialize(GetType(SqliteFactory).Name)
	End Sub

	''' <summary>
	''' Resolves type information through .NET Reflection.
	''' </summary>
	Private Shared Sub ResolveType()
		InitializeLogging()
		Dim assemblyId As System.String = StringResolver.Lookup(-2107945965)

		' With throwOnError False, ProviderType stays Nothing when the type cannot be loaded, and
		' GetService then answers only IDatabaseInitializer.
		ProviderType = System.Type.GetType(DiagnosticsHelper.FormatMessage(CultureInfo.InvariantCulture, StringResolver.Lookup(-2107945759), New Object() {assemblyId}), False)
	End Sub

	''' <summary>
	''' Provides a strong-typed service object for the implemented provider.
	''' </summary>
	''' <param name="serviceType">The Type of the service object requested.</param>
	''' <returns>The resolved service object.</returns>
	''' <seealso cref="IServiceProvider.GetService" />
	Private Function IServiceProvider_GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
		' The ProviderType null check keeps a null serviceType from matching when ProviderType
		' failed to resolve.
		If (serviceType Is GetType(IDatabaseInitializer)) OrElse (ProviderType IsNot Nothing AndAlso serviceType Is ProviderType) Then
			Dim serv As Object = GetServiceInstance()

			' Logged only when SessionHandle.rfq() is True; null values are replaced by a fixed
			' placeholder string before formatting.
			If SessionHandle.rfq() Then
				SqliteLogging.Log(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture,
							StringResolver.Lookup(-2107945120), New Object() {If((serv IsNot Nothing), serv.ToString(), StringResolver.Lookup(-2108111192)), If(serviceType IsNot Nothing, serviceType.ToString(), StringResolver.Lookup(-2108111192))}))
			End If
			Return serv
		End If

		If SessionHandle.rfq() Then
			SqliteLogging.Log(DiagnosticsHelper.FormatMessage(CultureInfo.CurrentCulture,
				StringResolver.Lookup(-2107945177), New Object() {If(serviceType IsNot Nothing, serviceType.ToString(), StringResolver.Lookup(-2108111192))}))
		End If

		' Any other service type gets Nothing, as IServiceProvider expects for unsupported
		' services.
		Return (Nothing)
	End Function

	''' <summary>
	''' Gets the provider services object.
	''' </summary>
	''' <returns>The requested service object, or null if it cannot be created.</returns>
	<ReflectionPermission(SecurityAction.Assert, MemberAccess:=True)>
	Private Function GetServiceInstance() As Object

		' A found instance is cached in a shared field; while it is Nothing, every call retries
		' the lookup.
		If ServiceInstance Is Nothing Then

			' A name from mhu takes priority over GenericName; either one is used as a format
			' string filled with this assembly's version.
			Dim serviceTypeName As String = NativeMethods2.mhu(StringResolver.Lookup(-2107945197), Nothing)

			Dim serviceAssemId As Version = Me.GetType().Assembly.GetName().Version
			If serviceTypeName IsNot Nothing Then
				serviceTypeName = DiagnosticsHelper.FormatMessage(CultureInfo.InvariantCulture, serviceTypeName, New Object() {serviceAssemId})
			Else
				serviceTypeName = DiagnosticsHelper.FormatMessage(CultureInfo.InvariantCulture, GenericName, New Object() {serviceAssemId})
			End If

			' Type.GetType returns Nothing here instead of throwing, so a missing type or field
			' leaves ServiceInstance as Nothing.
			Dim serviceType As Type = Type.GetType(serviceTypeName, False)

			If serviceType IsNot Nothing Then

				' The value is read from a static non-public field, which is why the method
				' asserts ReflectionPermission MemberAccess.
				Dim field As FieldInfo = serviceType.GetField(StringResolver.Lookup(-2107944967), ResolveFlags)
				If field IsNot Nothing Then
					ServiceInstance = field.GetValue(Nothing)
				End If
			End If
		End If

		Return ServiceInstance
	End Function
End Class
