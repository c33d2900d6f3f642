' Stand-in for the WinForms members Mono lacks (a build-time tool, Linux only; never part of a
' Windows build). Mono 6.8's System.Windows.Forms has no Control.DeviceDpi, no
' Control.DpiChangedAfterParent event with its overridable OnDpiChangedAfterParent, and no
' Form.DpiChanged event with its DpiChangedEventHandler and DpiChangedEventArgs types. This tool
' reads the installed Mono assembly, adds just those members and writes the copy into each output
' folder given on the command line, where Mono loads it before the GAC one. DeviceDpi reports
' Mono's own screen DPI; the events are never raised by Mono, as it does not track DPI changes.
Imports System.IO
Imports Mono.Cecil
Imports Mono.Cecil.Cil

Module Program
    Private Const Source As String = "/usr/lib/mono/4.5/System.Windows.Forms.dll"

    Function Main(args As String()) As Integer
        Dim real = New FileInfo(Source)
        Dim target = real.ResolveLinkTarget(True)
        If target IsNot Nothing Then real = New FileInfo(target.FullName)
        If Not real.Exists Then Console.Error.WriteLine("Mono's System.Windows.Forms.dll not found: " & Source) : Return 1
        Dim pending = args.Where(Function(folder) Not File.Exists(Path.Combine(folder, "System.Windows.Forms.dll")) OrElse
                                     File.GetLastWriteTimeUtc(Path.Combine(folder, "System.Windows.Forms.dll")) < real.LastWriteTimeUtc).ToArray()
        If pending.Length = 0 Then Return 0
        Dim image As Byte()
        Using assembly = AssemblyDefinition.ReadAssembly(real.FullName, New ReaderParameters With {.InMemory = True})
            AddMembers(assembly.MainModule)
            Using buffer As New MemoryStream()
                assembly.MainModule.Mvid = Guid.NewGuid()
                assembly.Write(buffer)
                image = buffer.ToArray()
            End Using
        End Using
        For Each folder In pending
            Directory.CreateDirectory(folder)
            File.WriteAllBytes(Path.Combine(folder, "System.Windows.Forms.dll"), image)
            Dim config = Path.Combine(real.DirectoryName, "System.Windows.Forms.dll.config")
            If File.Exists(config) Then File.Copy(config, Path.Combine(folder, "System.Windows.Forms.dll.config"), True)
        Next
        Return 0
    End Function

    Private Function TypeRef(moduleValue As ModuleDefinition, fullName As String) As TypeReference
        Return moduleValue.GetTypeReferences().First(Function(t) t.FullName = fullName)
    End Function

    ''' <summary>
    ''' Reuses a member reference the module already holds, so no reference points at the tool's own
    ''' runtime; otherwise makes one on the module's own type reference.
    ''' </summary>
    Private Function MethodRef(moduleValue As ModuleDefinition, declaring As TypeReference, name As String, returnType As TypeReference, hasThis As Boolean, ParamArray parameters As TypeReference()) As MethodReference
        Dim existing = moduleValue.GetMemberReferences().OfType(Of MethodReference)().FirstOrDefault(
            Function(m) m.DeclaringType.FullName = declaring.FullName AndAlso m.Name = name AndAlso m.Parameters.Count = parameters.Length AndAlso
                        m.Parameters.Select(Function(p) p.ParameterType.FullName).SequenceEqual(parameters.Select(Function(p) p.FullName)))
        If existing IsNot Nothing Then Return existing
        Dim created As New MethodReference(name, returnType, declaring) With {.HasThis = hasThis}
        For Each parameter In parameters
            created.Parameters.Add(New ParameterDefinition(parameter))
        Next
        Return created
    End Function

    Private Sub AddMembers(moduleValue As ModuleDefinition)
        Dim types = moduleValue.TypeSystem
        Dim control = moduleValue.GetType("System.Windows.Forms.Control")
        Dim form = moduleValue.GetType("System.Windows.Forms.Form")
        Dim hwnd = moduleValue.GetType("System.Windows.Forms.Hwnd")
        Dim eventHandler = TypeRef(moduleValue, "System.EventHandler")
        Dim eventArgs = TypeRef(moduleValue, "System.EventArgs")
        Dim graphics = TypeRef(moduleValue, "System.Drawing.Graphics")
        TypeRef(moduleValue, "System.Drawing.Rectangle").IsValueType = True

        ' Control.DeviceDpi: the DPI of Mono's cached screen Graphics.
        Dim getDpi As New MethodDefinition("get_DeviceDpi", MethodAttributes.Public Or MethodAttributes.HideBySig Or MethodAttributes.SpecialName, types.Int32)
        Dim il = getDpi.Body.GetILProcessor()
        ' Unlike WinForms, where DeviceDpi follows the monitor a control is on, this calls a
        ' static member, so every control reports the same value, and Conv_I4 truncates the float
        ' DpiX.
        il.Emit(OpCodes.Call, hwnd.Methods.First(Function(m) m.Name = "get_GraphicsContext"))
        il.Emit(OpCodes.Callvirt, MethodRef(moduleValue, graphics, "get_DpiX", types.Single, True))
        il.Emit(OpCodes.Conv_I4)
        il.Emit(OpCodes.Ret)
        control.Methods.Add(getDpi)
        control.Properties.Add(New PropertyDefinition("DeviceDpi", PropertyAttributes.None, types.Int32) With {.GetMethod = getDpi})

        ' Control.DpiChangedAfterParent and the overridable OnDpiChangedAfterParent that raises it.
        Dim afterParent = AddEvent(moduleValue, control, "DpiChangedAfterParent", eventHandler)
        Dim raise As New MethodDefinition("OnDpiChangedAfterParent", MethodAttributes.Family Or MethodAttributes.HideBySig Or MethodAttributes.NewSlot Or MethodAttributes.Virtual, types.Void)
        raise.Parameters.Add(New ParameterDefinition("e", ParameterAttributes.None, eventArgs))
        EmitRaise(raise, afterParent, MethodRef(moduleValue, eventHandler, "Invoke", types.Void, True, types.Object, eventArgs))
        control.Methods.Add(raise)

        ' Form.DpiChanged with its delegate and event argument types.
        Dim args As New TypeDefinition("System.Windows.Forms", "DpiChangedEventArgs", TypeAttributes.Public Or TypeAttributes.BeforeFieldInit, TypeRef(moduleValue, "System.ComponentModel.CancelEventArgs"))
        moduleValue.Types.Add(args)
        Dim handler As New TypeDefinition("System.Windows.Forms", "DpiChangedEventHandler", TypeAttributes.Public Or TypeAttributes.Sealed, TypeRef(moduleValue, "System.MulticastDelegate"))
        Dim constructor As New MethodDefinition(".ctor", MethodAttributes.Public Or MethodAttributes.HideBySig Or MethodAttributes.SpecialName Or MethodAttributes.RTSpecialName, types.Void) With {.ImplAttributes = MethodImplAttributes.Runtime Or MethodImplAttributes.Managed}
        constructor.Parameters.Add(New ParameterDefinition("object", ParameterAttributes.None, types.Object))
        constructor.Parameters.Add(New ParameterDefinition("method", ParameterAttributes.None, types.IntPtr))
        Dim invoke As New MethodDefinition("Invoke", MethodAttributes.Public Or MethodAttributes.HideBySig Or MethodAttributes.NewSlot Or MethodAttributes.Virtual, types.Void) With {.ImplAttributes = MethodImplAttributes.Runtime Or MethodImplAttributes.Managed}
        invoke.Parameters.Add(New ParameterDefinition("sender", ParameterAttributes.None, types.Object))
        invoke.Parameters.Add(New ParameterDefinition("e", ParameterAttributes.None, args))
        handler.Methods.Add(constructor)
        handler.Methods.Add(invoke)
        moduleValue.Types.Add(handler)
        ' Only the event is added to Form; the protected virtual OnDpiChanged that WinForms
        ' declares is absent here, so a form cannot override it.
        AddEvent(moduleValue, form, "DpiChanged", handler)
    End Sub

    ''' <summary>
    ''' Adds an event as add/remove accessors over a private delegate field, which it returns.
    ''' </summary>
    Private Function AddEvent(moduleValue As ModuleDefinition, owner As TypeDefinition, name As String, handlerType As TypeReference) As FieldDefinition
        Dim field As New FieldDefinition("_added" & name, FieldAttributes.Private, handlerType)
        owner.Fields.Add(field)
        Dim delegateType = TypeRef(moduleValue, "System.Delegate")
        Dim declared As New EventDefinition(name, EventAttributes.None, handlerType)
        For Each accessor In {"add", "remove"}
            Dim method As New MethodDefinition(accessor & "_" & name, MethodAttributes.Public Or MethodAttributes.HideBySig Or MethodAttributes.SpecialName, moduleValue.TypeSystem.Void)
            method.Parameters.Add(New ParameterDefinition("value", ParameterAttributes.None, handlerType))
            Dim il = method.Body.GetILProcessor()
            il.Emit(OpCodes.Ldarg_0)
            il.Emit(OpCodes.Ldarg_0)
            il.Emit(OpCodes.Ldfld, field)
            il.Emit(OpCodes.Ldarg_1)
            il.Emit(OpCodes.Call, MethodRef(moduleValue, delegateType, If(accessor = "add", "Combine", "Remove"), delegateType, False, delegateType, delegateType))
            il.Emit(OpCodes.Castclass, handlerType)
            il.Emit(OpCodes.Stfld, field)
            il.Emit(OpCodes.Ret)
            owner.Methods.Add(method)
            If accessor = "add" Then declared.AddMethod = method Else declared.RemoveMethod = method
        Next
        owner.Events.Add(declared)
        Return field
    End Function

    Private Sub EmitRaise(method As MethodDefinition, field As FieldDefinition, invoke As MethodReference)
        Dim il = method.Body.GetILProcessor()
        Dim done = il.Create(OpCodes.Ret)
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Ldfld, field)
        il.Emit(OpCodes.Brfalse_S, done)
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Ldfld, field)
        il.Emit(OpCodes.Ldarg_0)
        il.Emit(OpCodes.Ldarg_1)
        il.Emit(OpCodes.Callvirt, invoke)
        il.Append(done)
    End Sub
End Module
