Imports System.IO
Imports System.Reflection

''' <summary>
''' Does the screen layer's part: creates the named OM class, sets its ScrXmlSchema and
''' ScrXmlCaption from Screens/ beside the assemblies, calls the named public method and prints
''' element 0 and element 1 of the result, then each ByRef argument as the method left it.
''' Usage: example OMClass Method Arg... where an argument @file stands for that file's text.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: example OMClass Method [arg | @requestfile]...")
            Return 2
        End If
        ' The screens carry dd-MM-yyyy dates, which en-GB reads.
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.GetCultureInfo("en-GB")
        CultureInfo.CurrentCulture = CultureInfo.GetCultureInfo("en-GB")
        Dim omType As Type = GetType(WELNONO.DAL_Address).Assembly.GetTypes().First(Function(t) t.Name = args(0))
        Dim om As Object = Activator.CreateInstance(omType)
        Dim screens As String = Path.Combine(AppContext.BaseDirectory, "Screens", args(0))
        omType.GetProperty("ScrXmlSchema").SetValue(om, File.ReadAllText(screens & ".xsd"))
        omType.GetProperty("ScrXmlCaption").SetValue(om, File.ReadAllText(screens & ".captions.xml"))

        Dim method As MethodInfo = omType.GetMethod(args(1))
        Dim params() As ParameterInfo = method.GetParameters()
        Dim values(params.Length - 1) As Object
        For i As Integer = 0 To params.Length - 1
            If i + 2 < args.Length Then
                Dim arg As String = args(i + 2)
                If arg.StartsWith("@") Then arg = File.ReadAllText(arg.Substring(1))
                Dim pType As Type = params(i).ParameterType
                values(i) = Convert.ChangeType(arg, If(pType.IsByRef, pType.GetElementType(), pType))
            Else
                values(i) = params(i).DefaultValue
            End If
        Next

        Dim result As Object = method.Invoke(om, values)
        If TypeOf result Is String() Then
            Console.WriteLine(CType(result, String())(0))
            Console.WriteLine(CType(result, String())(1))
        Else
            Console.WriteLine(result)
        End If
        ' A ByRef argument, such as the response that FnAppenMsgSet changes, is printed as it came back.
        For i As Integer = 0 To params.Length - 1
            If params(i).ParameterType.IsByRef Then Console.WriteLine(values(i))
        Next
        Return 0
    End Function

End Module
