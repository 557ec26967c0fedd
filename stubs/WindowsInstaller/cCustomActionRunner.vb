' Plays the installer's part for a custom action: loads the action's assembly, makes a session of the NAME=value
' arguments and calls the [CustomAction] method; prints its result and the properties it set.
' Usage: mono Microsoft.Deployment.WindowsInstaller.exe <action.dll> <Method> [NAME=value ...]
Imports System.Reflection

Namespace Global.Microsoft.Deployment.WindowsInstaller

    Public Module cCustomActionRunner

        Public Function Main(args As String()) As Integer
            Dim dicProps As New Dictionary(Of String, String)
            For Each sArg In args.Skip(2)
                Dim i = sArg.IndexOf("="c)
                dicProps(sArg.Substring(0, i)) = sArg.Substring(i + 1)
            Next
            Dim session As New Session(dicProps)
            Dim mi = Assembly.LoadFrom(args(0)).GetTypes().
                SelectMany(Function(t) t.GetMethods(BindingFlags.Public Or BindingFlags.Static)).
                First(Function(m) m.Name = args(1) AndAlso m.GetCustomAttributes(GetType(CustomActionAttribute), False).Any())
            Dim result = DirectCast(mi.Invoke(Nothing, {session}), ActionResult)
            Console.WriteLine(args(1) & ": " & result.ToString())
            For Each kv In session.Properties
                Console.WriteLine(kv.Key & "=" & kv.Value)
            Next
            Return If(result = ActionResult.Success, 0, 1)
        End Function

    End Module

End Namespace
