' Does the host program's part, since no host is here: reads a run file in JSON (the first
' argument) into RunResultsData, runs the Calculator plug-in on it and writes the EndResultsData
' that comes back to standard output as JSON.
Imports System.IO
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.Unicode

Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Example <run.json>")
            Return 2
        End If
        Dim options As New JsonSerializerOptions With {
            .IncludeFields = True,
            .WriteIndented = True,
            .Encoder = JavaScriptEncoder.Create(UnicodeRanges.All)
        }
        options.Converters.Add(New JsonStringEnumConverter())
        Dim run = JsonSerializer.Deserialize(Of Calculator.Calculator.RunResultsData)(File.ReadAllText(args(0)), options)
        Dim results = New Calculator.Calculator().ExecuteCalculate(run, run, run)
        Console.WriteLine(JsonSerializer.Serialize(results, options))
        Return 0
    End Function
End Module
