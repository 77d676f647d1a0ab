''' <summary>
''' Reads the component files into a conversion tool, the tinyCSL platform and the system
''' specification in this folder, and prints what the AEE controller's readers made of them.
''' </summary>
Module Example
    Sub Main()
        Dim tool As New ITool()
        ' Both files are loaded before anything is printed, in this order, so tool._components
        ' lists Core first and Fan second.
        For Each file As String In {"Core.xml", "Fan.xml"}
            tool._components.Add(New PComponent(file, tool))
        Next
        Console.WriteLine("Component types:")
        For Each comp As PComponent In tool._components
            ' Each parameter shows as name As type, joined by commas; a type with no parameters
            ' prints its name followed by a bare colon.
            Console.WriteLine("  " & comp._name & ": " & String.Join(", ", comp._paramList.Select(Function(p) p._name & " As " & p._dataType)))
            For Each r As PRule In comp._ruleList
                Console.WriteLine("    rule " & r.constraint)
            Next
        Next

        Dim platform As New Platform()
        platform.ReadInTinyCSL("engine.tcsl")
        Console.WriteLine("Platform components:")
        For Each comp As Component In platform.Components
            Console.WriteLine("  " & comp._name & ": " & String.Join(", ", comp._paramList.Select(Function(p) p._name & " As " & p._dataType)))
            For Each r As AEEControllerv1_2local.Rule In comp._assumptions
                ' Assumptions and guarantees are trimmed of surrounding whitespace before
                ' printing, while global rules below are printed as stored.
                Console.WriteLine("    assumption " & r.constraint.Trim())
            Next
            For Each r As AEEControllerv1_2local.Rule In comp._guarantees
                Console.WriteLine("    guarantee " & r.constraint.Trim())
            Next
        Next
        For Each r As AEEControllerv1_2local.Rule In platform.Rules
            Console.WriteLine("Global rules: " & r.constraint)
        Next

        ' The spec gets the same tool whose _components were filled above.
        Dim spec As New SystemSpec(tool)
        For Each line As String In IO.File.ReadAllLines("engine.spec")
            ' Lines go to the parser one at a time in file order, blank ones included.
            spec.ParseSystemSpecOneline(line)
        Next
        Console.WriteLine("Instances:")
        For Each inst As PComponentInst In spec._componentInsts.List()
            Console.WriteLine("  " & inst.Name & " instanceOf " & inst.ComponentType._name & ": " & String.Join(", ", inst.ParamList.Select(Function(p) p.ParamType._name & " = " & p.ParamValue)))
            ' Each instance's extra integer-valued entries are printed as guarantees, one line per
            ' key.
            For Each extra As KeyValuePair(Of String, Integer) In inst.AdditionalParamList
                Console.WriteLine("    guarantee " & extra.Key & " = " & extra.Value)
            Next
        Next
    End Sub
End Module
