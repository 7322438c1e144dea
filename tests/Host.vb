Imports System.Runtime.CompilerServices
Imports HYSYS

' Mono's CreateObject loads the output folder's assemblies, which fails when tests run it at once; the clipboard is shared too.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Adds the extension to a case the way the host does, and reads its variables.</summary>
Module Host

    Function AddExtension(Case1 As Flowsheet) As ExtnUnitOperationContainer
        Dim Container As New ExtnUnitOperationContainer(Case1, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mach20.edf"))
        Container.Initialize(False)
        Return Container
    End Function

    <Extension>
    Function Var(Container As ExtnUnitOperationContainer, Tag As String) As Object
        Return Container.FindVariable(Tag).Variable
    End Function

    <Extension>
    Function Descriptions(Container As ExtnUnitOperationContainer) As String()
        Return Container.Status().Conditions.Select(Function(Condition) Condition.Item3).ToArray()
    End Function

End Module
