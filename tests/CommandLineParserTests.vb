Imports System.Reflection
Imports Xunit

Public Class CommandLineParserTests
    <Fact>
    Public Sub ReadsStartOptionsAndIgnoresMalformedOnes()
        Dim clp As New CommandLineParser()
        ' ParseArguments is not public, so it is found among the non-public instance methods and
        ' invoked with the array as its one argument.
        Dim parse = GetType(CommandLineParser).GetMethod("ParseArguments", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The asserts expect case-insensitive keys, stripped quotes, the last duplicate winning,
        ' and no entry for an empty key, a key without "=", or an argument without the leading
        ' slash.
        Dim args = {"/APP=Demo", "/folder=""C:\Demo Folder""", "/url=first", "/url=second", "/=x", "/flag", "appfile=Demo.exe"}
        parse.Invoke(clp, New Object() {args})

        Assert.Equal("Demo", clp.GetValue("app"))
        Assert.Equal("C:\Demo Folder", clp.GetValue("folder"))
        Assert.Equal("second", clp.GetValue("url"))
        Assert.False(clp.Contains("flag"))
        Assert.False(clp.Contains("appfile"))
        Assert.False(clp.Contains(""))
        Assert.Null(clp.GetValue("appfile"))
    End Sub
End Class
