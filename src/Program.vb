' Handles a status code passed as the first argument. On "9" it saves the title and platform from
' the second and third arguments and empties the two obsfile outputs. On "3" it copies the saved
' values into those outputs and, if geturl is set, sends a status GET request. On "4" it empties
' the outputs and reports status 99. The settings file is read before anything else, and "3" only
' works after a "9" run has written args1.txt and args2.txt.
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    ''' <summary>
    ''' Logged at INFO at the start of every run.
    ''' </summary>
    Private VERSION As String = "0.1.1"

    ''' <summary>
    ''' If left empty, Main writes to obsargs1.txt in basedir instead.
    ''' </summary>
    Private obscurrenttitle As String = ""
    Private obscurrentplatform As String = ""

    ''' <summary>
    ''' The query pairs are appended straight onto this value, so it has to end with its own "?" or
    ''' "&amp;".
    ''' </summary>
    Private geturl As String = ""

    ''' <summary>
    ''' The threshold set by the "log" key: 0 logs nothing to file, 1 logs INFO, and 2 logs INFO and
    ''' DEBUG.
    ''' </summary>
    Private logit As Short = 0
    Private basedir As String = AppContext.BaseDirectory()
    Private INFO As Short = 1
    Private DEBUG As Short = 2

    ''' <summary>
    ''' When True, every message goes to the console whatever logit is, and Main waits for Space
    ''' before it ends.
    ''' </summary>
    Private INDEBUG As Boolean = False

    Private Function getver() As String
        Return VERSION
    End Function

    Private Sub log(ByVal text As String, ByVal level As Short)
        Dim logtext As String
        Select Case level
            Case INFO
                logtext = "INFO"
            Case DEBUG
                logtext = "DEBUG"
            Case Else
                logtext = "OTHER"
        End Select
        ' A message is kept when the threshold reaches its level. For example, with logit = 1,
        ' INFO (1) is written and DEBUG (2) is skipped.
        If logit >= level Or INDEBUG Then
            If INDEBUG Then
                Console.WriteLine(logtext + ": " + text)
            Else
                ' The file is opened in append mode and closed for each message, so log.txt grows
                ' across runs.
                Dim sw As StreamWriter = File.AppendText(basedir + "log.txt")
                sw.WriteLine(logtext + ": " + text)
                sw.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads key=value lines. Lines starting with "#", lines without "=" and unknown keys are
    ''' ignored, and a missing file leaves every default in place.
    ''' </summary>
    Private Sub getconfig(ByVal filename As String)
        If File.Exists(filename) Then
            Dim sr As StreamReader = File.OpenText(filename)
            Dim line As String = ""
            Do While line IsNot Nothing
                line = sr.ReadLine()
                If line IsNot Nothing Then
                    If line.StartsWith("#") = False Then
                        If line.IndexOf("=") <> -1 Then
                            Dim strsplit() As String = line.Split("=")
                            ' A line with more than one "=" ends parsing of the whole file, and
                            ' only the values set before it are kept, so no value can contain "=".
                            If strsplit.Length = 2 Then
                                Select Case strsplit(0).Trim
                                    Case "obscurrenttitle"
                                        obscurrenttitle = strsplit(1).Trim
                                    Case "obscurrentplatform"
                                        obscurrentplatform = strsplit(1).Trim
                                    Case "geturl"
                                        geturl = strsplit(1).Trim
                                    Case "log"
                                        ' Val reads the leading number, so a non-numeric value
                                        ' gives 0 and turns file logging off.
                                        logit = Val(strsplit(1))
                                End Select
                            Else
                                sr.Close()
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Loop
            sr.Close()
            log("Config done", DEBUG)
        End If
    End Sub

    Sub Main(args As String())

        Dim argument1 As String = ""
        Dim argument2 As String = ""
        Dim argument3 As String = ""
        Dim requestget As HttpWebRequest

        ' Loaded first so that logit and the output paths apply to everything that follows.
        getconfig(basedir + "fbconfig.txt")

        ' Index 0 is the program path, so user arguments start at 1, and any that are missing stay
        ' "".
        If Environment.GetCommandLineArgs().Length > 1 Then
            argument1 = Environment.GetCommandLineArgs()(1)
        End If
        If Environment.GetCommandLineArgs().Length > 2 Then
            argument2 = Environment.GetCommandLineArgs()(2)
        End If
        If Environment.GetCommandLineArgs().Length > 3 Then
            argument3 = Environment.GetCommandLineArgs()(3)
        End If

        ' replace underscores with spaces
        argument2 = argument2.Replace("_", " ")
        argument3 = argument3.Replace("_", " ")

        ' remove anything within square brackets
        argument2 = Regex.Replace(argument2, "\[[^\s]*\]", "")
        ' Removes bracketed runs with no whitespace. For example, "Game_[USA]" becomes "Game
        ' [USA]" after the underscore step and then "Game ", while "[Rev 1]" is kept because of
        ' its space.
        argument3 = Regex.Replace(argument3, "\[[^\s]*\]", "")

        log(getver(), INFO)
        log("Basedir - " + basedir, DEBUG)
        log("0 - " + Environment.GetCommandLineArgs()(0), DEBUG)
        log("1 - " + argument1, DEBUG)
        log("2 - " + argument2, DEBUG)
        log("3 - " + argument3, DEBUG)

        Dim obsfile1 As String = basedir + "obsargs1.txt"
        Dim obsfile2 As String = basedir + "obsargs2.txt"

        If obscurrenttitle <> "" Then
            obsfile1 = obscurrenttitle
        End If

        If obscurrentplatform <> "" Then
            obsfile2 = obscurrentplatform
        End If

        If argument1 = "9" Then
            Dim sw As StreamWriter = New StreamWriter(basedir + "args1.txt")
            sw.WriteLine(argument2)
            sw.Close()
            Dim sw2 As StreamWriter = New StreamWriter(basedir + "args2.txt")
            sw2.WriteLine(argument3)
            sw2.Close()

            log("Game selected " + argument2 + " / " + argument3, INFO)

            ' Creating the file empties it or makes it new, and Dispose releases the handle
            ' straight away.
            File.Create(obsfile1).Dispose()
            File.Create(obsfile2).Dispose()

        ElseIf argument1 = "3" Then

            log("Game started", INFO)

            ' Overwrites the outputs. Throws if no earlier "9" run has created args1.txt and
            ' args2.txt.
            File.Copy(basedir + "args1.txt", obsfile1, True)
            File.Copy(basedir + "args2.txt", obsfile2, True)

            ' Read the file to get the args
            Dim sr As StreamReader = New StreamReader(basedir + "args1.txt")
            ' The saved selection takes the place of this call's own second and third arguments.
            argument2 = sr.ReadLine()
            sr.Close()
            Dim sr2 As StreamReader = New StreamReader(basedir + "args2.txt")
            argument3 = sr2.ReadLine()
            sr2.Close()

            If geturl <> "" Then
                ' Encoding makes spaces and symbols in the names valid inside the query string.
                argument2 = UrlEncode(argument2)
                argument3 = UrlEncode(argument3)
                Dim url As String = geturl + "status=1&plat=" + argument3 + "&title=" + argument2
                log("Calling URL - " + url, INFO)
                requestget = WebRequest.Create(New Uri(url))
                ' Only ContentLength is logged, and the body is never read.
                Dim responseget As WebResponse = requestget.GetResponse()
                log("URL response = " + responseget.ContentLength.ToString, INFO)
                responseget.Close()
                'GET rquest, ingnore the response.
            Else
                ' Leaving here also skips the debug key wait.
                Exit Sub
            End If

        ElseIf argument1 = "4" Then
            File.Create(obsfile1).Dispose()
            File.Create(obsfile2).Dispose()

            If geturl <> "" Then
                ' Status 99 is sent with an empty platform and title.
                Dim url As String = geturl + "status=99&plat=&title="
                requestget = WebRequest.Create(New Uri(url))
                Dim responseget As WebResponse = requestget.GetResponse()
                log("URL response = " + responseget.ContentLength.ToString, INFO)
                responseget.Close()
            Else
                Exit Sub
            End If

        End If

        ' Polls every 100 ms so the console output stays visible until Space is pressed.
        If INDEBUG = True Then
            Dim key As ConsoleKeyInfo
            Do
                If Console.KeyAvailable Then
                    key = Console.ReadKey(True)
                    If key.Key = ConsoleKey.Spacebar Then
                        Exit Do
                    End If
                End If
                Thread.Sleep(100)
            Loop
        End If

    End Sub
End Module
