Imports System.Reflection
Imports System.Reflection.Emit

''' <summary>
''' Mono has no WPF. The program's assembly carries the WPF attribute ThemeInfo, and Mono reads every
''' assembly attribute (and aborts when one cannot be decoded) the first time a test reaches one of
''' the program's Friend classes. Under Mono only, this answers the load of PresentationFramework with
''' an in-memory assembly holding just that attribute and its enum, so the attribute can be decoded.
''' Every test class calls Ensure in its constructor, before its test methods are compiled.
''' </summary>
Public NotInheritable Class MonoPresentationFramework
    Private Shared s_Done As Boolean
    Private Shared s_Assembly As Assembly

    Public Shared Sub Ensure()
        SyncLock GetType(MonoPresentationFramework)
            If s_Done OrElse Type.GetType("Mono.Runtime") Is Nothing Then Return
            s_Done = True
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Resolve
        End SyncLock
    End Sub

    Private Shared Function Resolve(sender As Object, args As ResolveEventArgs) As Assembly
        If New AssemblyName(args.Name).Name <> "PresentationFramework" Then Return Nothing
        SyncLock GetType(MonoPresentationFramework)
            If s_Assembly Is Nothing Then s_Assembly = Build(New AssemblyName(args.Name))
            Return s_Assembly
        End SyncLock
    End Function

    Private Shared Function Build(name As AssemblyName) As Assembly
        Dim asm As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Run)
        Dim m As ModuleBuilder = asm.DefineDynamicModule("PresentationFramework")
        Dim location As EnumBuilder = m.DefineEnum("System.Windows.ResourceDictionaryLocation", TypeAttributes.Public, GetType(Integer))
        location.DefineLiteral("None", 0)
        location.DefineLiteral("SourceAssembly", 1)
        location.DefineLiteral("ExternalAssembly", 2)
        Dim locationType As Type = location.CreateType()
        Dim attr As TypeBuilder = m.DefineType("System.Windows.ThemeInfoAttribute", TypeAttributes.Public Or TypeAttributes.Sealed, GetType(Attribute))
        Dim ctor As ConstructorBuilder = attr.DefineConstructor(MethodAttributes.Public, CallingConventions.Standard, {locationType, locationType})
        Dim il As ILGenerator = ctor.GetILGenerator()
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Call, GetType(Attribute).GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing))
        il.Emit(OpCodes.Ret)
        attr.CreateType()
        Return asm
    End Function
End Class
