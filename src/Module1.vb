' Main times the loading of test.csv, then prints each record's Year and Make and the record
' count. CSVDataContext reads the whole file and takes its first line as header keys, splitting it
' on commas or tabs after removing spaces. Each later line is split only on separators outside
' quotes, and its fields become a Record matched to the keys by position. Record keeps values in a
' dictionary and exposes them as late-bound members.
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Dynamic

Module Module1

    Sub Main()
        Dim timespan As New Stopwatch()
        timespan.Start()
        Dim cdc As CSVDataContext = New CSVDataContext("test.csv")
        ' The query is deferred, but Records is already filled by the constructor, so the
        ' stopwatch measures file loading.
        Dim list = From r In cdc.Records Select r
        timespan.Stop()
        For Each r In list
            Console.WriteLine("{0} {1}", r.Year, r.Make)
        Next
        Console.WriteLine(New String("="c, 20))
        Console.WriteLine("{0} records fetched in {1} seconds.", list.Count, timespan.Elapsed.TotalSeconds)
    End Sub

    Public Class CSVDataContext
        Private Property keys As List(Of String)

        Public Property Records As List(Of Object)

        Public Sub New(ByVal filePath As String)
            If File.Exists(filePath) Then
                Try
                    Dim lines As String() = File.ReadAllLines(filePath)
                    keys = New List(Of String)(lines(0).Replace(" ", "").Split(","c, ControlChars.Tab))
                    Records = New List(Of Object)

                    For i = 1 To lines.Length - 1
                        Dim record = New Record()
                        ' An odd quote count means a quoted field runs onto the next line, so that
                        ' line is appended without a newline and skipped by i += 1 below; `1,"a`
                        ' has one quote.
                        Dim hasOpenQuote = lines(i).Where(Function(c) c = """").Count Mod 2 = 1
                        If hasOpenQuote Then
                            lines(i) = lines(i) & lines(i + 1)
                        End If
                        ' The lookahead splits only where an even number of quotes follows, so
                        ' `1997,"Ford, Inc",x` yields three fields.
                        Dim currentLine As IEnumerable(Of String) = System.Text.RegularExpressions.Regex.Split(lines(i), "[\t,](?=(?:[^\""]|\""[^\""]*\"")*$)")
                        For j = 0 To keys.Count - 1
                            record.AddPair(keys(j), currentLine(j))
                        Next
                        If hasOpenQuote Then
                            i += 1
                        End If
                        Records.Add(record)

                    Next
                Catch ex As Exception
                    ' Any failure while reading or parsing surfaces as a FormatException.
                    Throw New FormatException()
                End Try
            Else
                Throw New FileNotFoundException()

            End If

        End Sub

        Public Class Record
            Inherits DynamicObject
            Dim dictionary As New Dictionary(Of String, Object)()

            Public Sub AddPair(ByVal key As String, ByVal value As Object)

                ' A string containing a quote loses its first and last characters and has doubled
                ' quotes collapsed, so `"say ""hi"""` becomes `say "hi"`.
                If value IsNot Nothing AndAlso value.[GetType]() = Type.GetType("System.String") Then
                    If value.ToString().Contains("""") Then
                        value = value.ToString().Substring(1, value.ToString().Length - 2)
                        value = value.ToString().Replace("""""", """")
                    End If
                End If
                dictionary(key) = value
            End Sub

            ''' <summary>
            ''' Late-bound access such as r.Year arrives here and is looked up by its header name.
            ''' </summary>
            Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
                result = dictionary(binder.Name)
                Return True
            End Function

            Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
                dictionary(binder.Name) = value
                Return True
            End Function

        End Class

    End Class

End Module
