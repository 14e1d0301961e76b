// Tests of the script evaluator stand-in the way the host's C# script runner uses it.
using CSScriptLibrary;
using Microsoft.CodeAnalysis.Scripting;
using Xunit;

public class ScriptHost
{
    public string Greet(string who) => "hello " + who;
}

public class EvaluatorTests
{
    [Fact]
    public void ScriptClassRunsAgainstTheHostObject()
    {
        dynamic script = CSScript.Evaluator.LoadCode(
            "using System;\npublic class Script {\n  ScriptHost hs;\n  public void InitHS(ScriptHost h) { hs = h; }\n" +
            "  public object run() { return hs.Greet(\"den\").ToUpper(); }\n}\n");
        script.InitHS(new ScriptHost());
        Assert.Equal("HELLO DEN", (string)script.run());
    }

    [Fact]
    public void CompileErrorsThrow()
    {
        Assert.Throws<CompilationErrorException>(() => CSScript.Evaluator.LoadCode("public class Script { int x = ; }"));
    }
}
