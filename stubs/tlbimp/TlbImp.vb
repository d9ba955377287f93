' Stand-in for the SDK's type-library importer (tlbimp.exe): not the importer, it reads no COM type
' information. It writes the wrapper assembly that /out: names, holding the type library it is given.
Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit

Module TlbImp
    Function Main(ByVal args As String()) As Integer
        Dim library As String = args.FirstOrDefault(Function(a) Not Text.RegularExpressions.Regex.IsMatch(a, "^/[A-Za-z]+(:|$)"))
        Dim output As String = args.Where(Function(a) a.StartsWith("/out:")).Select(Function(a) a.Substring(5)).FirstOrDefault()
        If library Is Nothing OrElse Not File.Exists(library) Then
            Console.Error.WriteLine("TlbImp : error : the type library " & library & " cannot be found")
            Return 1
        End If
        output = Path.GetFullPath(If(output, Path.GetFileNameWithoutExtension(library) & ".dll"))
        Dim name As New AssemblyName(Path.GetFileNameWithoutExtension(output))
        Dim wrapper As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, Path.GetDirectoryName(output))
        Dim m As ModuleBuilder = wrapper.DefineDynamicModule(name.Name, Path.GetFileName(output))
        m.DefineManifestResource(Path.GetFileName(library), New MemoryStream(File.ReadAllBytes(library)), ResourceAttributes.Public)
        wrapper.Save(Path.GetFileName(output))
        Console.WriteLine("Type library imported to " & output)
        Return 0
    End Function
End Module
