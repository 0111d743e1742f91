Imports gfCore
Imports gfInterface
Imports System.ComponentModel

''' <summary>
''' Holds the expression evaluator used by the nested calculate action: Eval checks the text,
''' GenerateEvalMethod wraps it in a Visual Basic class, and the result is compiled in memory and
''' run by reflection.
''' </summary>
Public Class run_script
    ''' <summary>
    ''' A calculation: numbers, arithmetic operators, Mod, parentheses, commas and the members of
    ''' System.Math, e.g. "2*3+System.Math.Sqrt(16)". Nothing else is compiled.
    ''' </summary>
    Private Shared ReadOnly moCalculation As New System.Text.RegularExpressions.Regex("^(\s|\d|\.|(?<=\d)E|[-+*/\\^(),]|\bMod\b|\bSystem\.Math\.[A-Z]+\b)*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Compiles the expression as the body of a static function and runs it. For example,
    ''' "2*3+System.Math.Sqrt(16)" passes the pattern, compiles to a function returning
    ''' 2*3+System.Math.Sqrt(16), and yields 10 as a Single boxed in the Object result.
    ''' </summary>
    Private Shared Function Eval(ByVal sExpression As String) As Object
        Dim cc As New Microsoft.VisualBasic.VBCodeProvider
        Dim icc As System.CodeDom.Compiler.ICodeGenerator
        Dim vCompilerUnit As System.CodeDom.Compiler.CompilerResults
        Dim vCompilerParams As System.CodeDom.Compiler.CompilerParameters
        Dim ass As System.Reflection.Assembly
        Dim mi As System.Reflection.MethodInfo
        Dim OutputAssembly, SourceFile As String
        Dim objCodeCompiler As System.CodeDom.Compiler.ICodeCompiler
        Dim sb As System.Text.StringBuilder
        Dim w As System.IO.TextWriter
        Dim tt As Type
        ' The expression is pasted verbatim into generated source, so only text matching
        ' moCalculation is compiled; any other text throws ArgumentException before any compiler
        ' is created.
        If Not moCalculation.IsMatch(sExpression) Then Throw New ArgumentException(String.Format("'{0}' is not a calculation.", sExpression))
        icc = cc.CreateGenerator
        SourceFile = "MyClass.vb"
        OutputAssembly = "MyClass.dll"
        sb = New System.Text.StringBuilder
        w = New System.IO.StringWriter(sb)
        ' The generator came from the VBCodeProvider, so the namespace is rendered as Visual Basic
        ' source into sb; the writer is closed before sb is read.
        GenerateEvalMethod(w, sExpression, icc)
        w.Close()

        objCodeCompiler = cc.CreateCompiler

        vCompilerParams = New System.CodeDom.Compiler.CompilerParameters
        With vCompilerParams
            .OutputAssembly = OutputAssembly
            .ReferencedAssemblies.Add("System.dll")
            .GenerateExecutable = False
            ' GenerateInMemory makes CompiledAssembly available directly to this process;
            ' System.dll is the only assembly referenced explicitly.
            .GenerateInMemory = True
            .IncludeDebugInformation = False
        End With
        vCompilerUnit = objCodeCompiler.CompileAssemblyFromSource(vCompilerParams, sb.ToString())

        ass = vCompilerUnit.CompiledAssembly

        ' These names must match the namespace, class and method that GenerateEvalMethod emits.
        tt = ass.GetType("MyNamespace.MyClass")


        mi = tt.GetMethod("MyMethod")

        ' MyMethod is Shared and takes no arguments, so it is invoked with no target and no
        ' parameters.
        Return CType(mi.Invoke(Nothing, Nothing), Single)

    End Function

    ''' <summary>
    ''' Builds namespace MyNamespace holding public class MyClass with a Public Shared function
    ''' MyMethod As System.Single, whose one statement returns the expression as an unparsed
    ''' snippet, then writes it through CodeGen.
    ''' </summary>
    Private Shared Sub GenerateEvalMethod(ByVal tw As System.IO.TextWriter, ByVal Expression As String, ByVal CodeGen As System.CodeDom.Compiler.ICodeGenerator)
        Dim myNamespace As New System.CodeDom.CodeNamespace("MyNamespace")
        Dim myType As New System.CodeDom.CodeTypeDeclaration("MyClass")
        myType.IsClass = True
        myType.TypeAttributes = System.Reflection.TypeAttributes.Public
        myNamespace.Types.Add(myType)


        Dim method As New System.CodeDom.CodeMemberMethod()
        method.Comments.Add(New System.CodeDom.CodeCommentStatement(String.Format("Expression:{0}", Expression)))
        method.Name = "MyMethod"
        method.ReturnType = New System.CodeDom.CodeTypeReference("System.Single")
        method.Attributes = System.CodeDom.MemberAttributes.Public Or System.CodeDom.MemberAttributes.Static

        method.Statements.Add(New System.CodeDom.CodeMethodReturnStatement(New System.CodeDom.CodeSnippetExpression(Expression)))

        myType.Members.Add(method)


        CodeGen.GenerateCodeFromNamespace(myNamespace, tw, Nothing)
    End Sub

    <Group("scripting"), Description("Calculate a sum, and store the result in a Value")> _
    Public Class calculate :Inherits gfCore.gfAction
        Public Function Execute(<Description("The calculation - can include mathematical functions")> ByVal Expression As String, _
        <Description("Value used to store the result")> ByVal Value_Name As gfValue) As eReturnCode
            ' The result stays Return_StopProcessingThis unless evaluating and storing both
            ' succeed; a rejected or failing expression is reported through Raise_Error instead.
            Execute = eReturnCode.Return_StopProcessingThis
            Try
                Raise_Message(String.Format("{0} EXPRESSION={1} VALUE={2}", ClassName, Expression, Value_Name), egfMessageCodes.Information)
                Dim tmp As Object
                tmp = run_script.Eval(Expression)
                ' The target passed here is a fresh gfValueClass that carries only Value_Name's
                ' name.
                Raise_SetValue(New gfValueClass(Value_Name.Name), tmp, False, False)
                Execute = eReturnCode.Return_KeepProcessing
            Catch ex As Exception
                Raise_Error(gfInterface.Utils.FormatError(ex))
            End Try

        End Function
    End Class
End Class
