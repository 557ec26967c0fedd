Imports System.Configuration
Imports System.Reflection

' Two pieces of Mono state that one test would otherwise hand on to the next:
' - Mono's net.tcp channel factories and listeners open a TransactionScope on the opening thread and never dispose it,
'   so Transaction.Current stays set there, and Npgsql and MySqlConnector enlist the next connections in it (it is
'   cleared through Mono's internal setter: the public one throws once that scope is complete).
' - Mono's System.Web (reached through HttpUtility, which RestSharp calls) swaps ConfigurationManager over to its web
'   configuration, which does not hold this assembly's config: a WCF binding named there (006's) is then not found.
' Each test ends with no ambient transaction and with the configuration the test run started with.
' The thread pool starts with at least 32 threads: on a two-core machine Mono's pool starts with two and adds more slowly
' than the stand-ins' listeners and the plug-ins' watchers take them, so later tests' timers and callbacks waited too long.
<Assembly: MonoStateReset>

<AttributeUsage(AttributeTargets.Assembly)>
Public Class MonoStateResetAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute

    Private Shared ReadOnly s_fldConfigSystem As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
    Private Shared s_oConfigSystem As Object
    Private Shared ReadOnly s_propAmbient As PropertyInfo = GetType(System.Transactions.Transaction).GetProperty("CurrentInternal", BindingFlags.NonPublic Or BindingFlags.Static)

    Public Overrides Sub Before(methodUnderTest As MethodInfo)
        If s_oConfigSystem Is Nothing AndAlso s_fldConfigSystem IsNot Nothing Then s_oConfigSystem = s_fldConfigSystem.GetValue(Nothing)
        Threading.ThreadPool.SetMinThreads(Math.Max(32, Environment.ProcessorCount), Math.Max(32, Environment.ProcessorCount))
    End Sub

    Public Overrides Sub After(methodUnderTest As MethodInfo)
        If s_propAmbient IsNot Nothing Then s_propAmbient.SetValue(Nothing, Nothing) Else System.Transactions.Transaction.Current = Nothing
        If s_oConfigSystem IsNot Nothing Then s_fldConfigSystem.SetValue(Nothing, s_oConfigSystem)
    End Sub
End Class
