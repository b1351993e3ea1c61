' Rewrites a MIF file so that each equation object is preceded by a String record holding an
' equivalent TeX expression. Main reads the source line by line and remembers the most recent ID
' record. It stores each MathFullForm expression under that ID. When a later AFrame record names a
' stored ID, Main writes the TeX translation before it. MIF2TeX recursively turns the bracketed
' expression, with [ and ] first swapped for « and », into TeX; MIFstr2TeX rewrites \x escapes in
' quoted strings, and MIFencode escapes the result for a MIF string. The /S switch translates one
' expression to the console instead.
Imports System.IO
Imports System.Windows.Forms

Module Main

    ''' <summary>
    ''' The single-threaded apartment is needed because the no-argument path shows an
    ''' OpenFileDialog.
    ''' </summary>
    <STAThread()>
    Public Function Main(cmdArgs As String()) As Integer

        ' Holds the ID from the latest ID or AFrame record, so an equation is keyed by whichever
        ' ID record came before its MathFullForm record.
        Dim objID As String
        Dim exitCode As Integer = 0
        Dim MIFfileName As String = ""
        ' Destination path; the output is itself a MIF file, copied from the source with TeX
        ' String records inserted.
        Dim TeXfileName As String = ""
        ' When True, the AFrame record line of a translated equation is still written after its
        ' String record.
        Dim KeepObjs As Boolean = False

        If cmdArgs.Length > 0 Then
            ' Contains does an exact, case-sensitive match on whole arguments, so "/s" or "/k" are
            ' not recognised as switches.
            If cmdArgs.Contains("/S") Then
                ' The expression is always taken from the second argument, wherever /S sits.
                ' Brackets are swapped because MIF2TeX only treats « and » as group delimiters.
                ' This path is outside the Try, so a translation error is not caught here.
                If cmdArgs.Length > 1 Then Console.WriteLine(MIF2TeX(cmdArgs(1).Replace("["c, "«"c).Replace("]"c, "»"c)))
                Exit Function
            End If
            ' Like /S, this exits through Exit Function, so the result is the default 0.
            If cmdArgs.Contains("/?") Then
                Console.WriteLine("MIF2TeX.exe  [[SourceFile] [DestFile] [/K]]  |  [/S expression]")
                Console.WriteLine("  Version 1.0 copyright © 2012 Sample Works")
                Console.WriteLine("  Parses an Adobe FrameMaker MIF file and replaces equations with equivalent TeX strings")
                Console.WriteLine()
                Console.WriteLine("  SourceFile     Name of source MIF file")
                Console.WriteLine("  DestFile       Name of destination MIF file. If unspecified a tag")
                Console.WriteLine("                 is added to the source filename")
                Console.WriteLine("  /K             Keep equation objects")
                Console.WriteLine("  /S expression  Translates a single MIF equation expression")
                Exit Function
            End If
            MIFfileName = cmdArgs(0)
            If cmdArgs.Length > 1 Then
                ' Second argument and successors are command options/switches
                If cmdArgs(1).First <> "/"c And cmdArgs(1).First <> "-"c Then TeXfileName = cmdArgs(1)
                ' Switches are only looked for when at least two arguments exist, so with a single
                ' argument KeepObjs stays False.
                KeepObjs = cmdArgs.Contains("/K")
            End If
        Else
            Dim openMIFfileDialog As New OpenFileDialog()
            openMIFfileDialog.Filter = "MIF 7.0 files (*.mif)|*.mif|All files (*.*)|*.*"
            openMIFfileDialog.FilterIndex = 1
            If openMIFfileDialog.ShowDialog() = DialogResult.OK Then
                MIFfileName = openMIFfileDialog.FileName
            End If
        End If

        ' Reached when the dialog is cancelled; the function ends with the default result 0 and
        ' writes nothing.
        If MIFfileName = "" Then Exit Function

        If TeXfileName = "" Then
            ' The tag goes before the extension, if any. For "doc.mif", this gives "doc" &
            ' " (parsed)" & ".mif"; for "doc", "doc (parsed)".
            TeXfileName = Left(MIFfileName, Len(MIFfileName) - Len(Path.GetExtension(MIFfileName))) & " (parsed)" & Path.GetExtension(MIFfileName)
        End If

        ' Maps object ID to the raw MathFullForm text. "N/A" marks an ID that received a second
        ' equation, and such equations are never translated.
        Dim equations As New Dictionary(Of String, String)

        Try
            ' StreamWriter with a path creates or overwrites the destination. Both streams are
            ' disposed even when an exception leaves the loop.
            Using mifFile As New StreamReader(MIFfileName), texFile As New StreamWriter(TeXfileName)

                Dim rec, lrec As String

                While Not mifFile.EndOfStream
                    rec = mifFile.ReadLine
                    ' lrec is trimmed only for pattern matching; rec keeps the original
                    ' indentation for the copy written out.
                    lrec = rec.Trim

                    ' Parse MIF records
                    If lrec Like "<ID *>" Then
                        ' For "<ID 12>" (length 7) this takes two characters from position 5,
                        ' giving "12".
                        objID = Mid(lrec, 5, Len(lrec) - 5)
                    ElseIf lrec Like "<MathFullForm `*" Then
                        rec = lrec
                        ' A long expression spans several lines. Each following line is trimmed
                        ' and appended without a separator until the text ends with the closing
                        ' quote. If the file ends first, ReadLine returns Nothing and the
                        ' resulting exception is reported by the handler below.
                        Do While Right(rec, 1) <> "'"
                            lrec = mifFile.ReadLine.Trim
                            rec &= lrec
                        Loop
                        If equations.ContainsKey(objID) Then
                            equations(objID) = "N/A"
                        Else
                            ' Drops the 15-character "<MathFullForm `" prefix and the trailing
                            ' quote. For "<MathFullForm `x'" (length 17), this takes one character
                            ' from position 16, giving "x".
                            equations.Add(objID, Mid(rec, 16, Len(rec) - 16))
                        End If
                    ElseIf lrec Like "<AFrame *>" Then
                        ' For "<AFrame 5>" (length 10) this takes one character from position 9,
                        ' giving "5".
                        objID = Mid(lrec, 9, Len(lrec) - 9)
                        If equations.ContainsKey(objID) Then
                            If equations(objID) <> "N/A" Then
                                ' The TeX is wrapped in $ delimiters and escaped with MIFencode so
                                ' its backslashes survive as MIF string content.
                                texFile.WriteLine("<String `$ " & MIFencode(MIF2TeX(equations(objID).Replace("["c, "«"c).Replace("]"c, "»"c))) & " $'")
                                ' The ">" closes the String record. The rest of the line is a MIF
                                ' comment quoting the raw expression for reference.
                                texFile.WriteLine("> #MIF eqn ID " & objID & ": " & equations(objID))
                                ' Without /K, only the AFrame line itself is dropped; all other
                                ' records are still copied by the WriteLine below.
                                If Not KeepObjs Then Continue While
                            End If
                        End If

                        ' Default output unless managed otherwise above and KeepObjs is asserted by user
                    End If
                    texFile.WriteLine(rec)
                End While
                equations = Nothing
            End Using

        Catch ex As Exception

            ' Any failure, whether a missing file, a malformed record or a translation error,
            ' lands here. The output written so far stays on disk and the result becomes -1.
            Console.WriteLine("An unexpected error occurred:")
            Console.WriteLine(ex.Message)
            exitCode = -1   ' Error exit
        End Try


        ' Successful conclusion
        If cmdArgs.Length = 0 AndAlso exitCode = 0 Then MsgBox("Operation successful.")
        Return exitCode
    End Function
    ''' <summary>
    ''' Splits one level of the expression and recurses into each argument. group becomes the text
    ''' before the first top-level «, and r collects the top-level arguments, separated by commas at
    ''' depth 1. For example, "plus«char«a»,char«b»»" gives group "plus" and r = {"char«a»",
    ''' "char«b»"}. Each of those becomes "a", so the result is "a + b".
    ''' </summary>
    Private Function MIF2TeX(ByVal MIF As String) As String

        Dim c, UpperIndex, LowerIndex, bracketStyle, primeCount As Integer
        Dim openObj As Boolean
        Dim buff, f, f2 As String
        Dim r As New Collection
        Dim cmmd As String = ""
        Dim group As String = ""
        Dim depth As Integer = 0
        Dim s As Integer = 0

        ' Break the expression recursively into its constituent elements
        For c = 1 To Len(MIF)
            buff = Mid(MIF, c, 1)
            Select Case buff
                Case "«"     ' 171    Open new group object
                    ' Only the outermost « sets group and the argument start; inner groups are
                    ' copied whole into the argument text.
                    If depth = 0 Then
                        s = c + 1
                        group = Left(MIF, c - 1)
                    End If
                    depth += 1
                Case "»"     ' 187    Close current group object
                    depth -= 1
                    If depth = 0 Then
                        r.Add(Mid(MIF, s, c - s))
                        s = c + 1
                    End If
                Case ","     ' 44    Degenerate case of a null second operand, eg. sqrt[x,]
                    ' A comma escaped with a backslash is part of an argument's text, not a
                    ' separator.
                    If depth = 1 And Mid(MIF, c - 1, 1) <> "\" Then
                        r.Add(Mid(MIF, s, c - s))
                        s = c + 1
                    End If
            End Select
        Next
        ' Input with no « is a leaf such as a letter, a number or a quoted string, and is returned
        ' unchanged through the Count = 0 case.
        If group = "" Then group = MIF

        ' Strips an option prefix such as "(*i1i*)". The loop has left c at Len(MIF)+1, so Left
        ' keeps all of group. Everything through the first "*)" is removed, and "(*i1i*)id"
        ' becomes "id".
        If Left(group, 2) = "(*" Then group = Mid(Left(group, c - 1), InStr(group, "*)") + 2)

        Select Case r.Count
            Case 0
                ' Terminal buffer (sqrt{} etc.) group is unary, binary or variadic
                cmmd = group
            Case 1   ' (op) or [[(op) (args)]] - unary operator
                f = MIF2TeX(r.Item(1))
                Select Case group
                    Case "prompt"
                        cmmd = ""
                    ' A single character passes through unchanged. A longer name becomes a TeX
                    ' control word, so char«alpha» gives "\alpha".
                    Case "char", "dummy"
                        If Len(f) = 1 Then          ' one-letter variable or number
                            cmmd = f
                        ElseIf f = "cpartial" Then
                            cmmd = "\partial"
                        Else
                            cmmd = "\" & f
                        End If
                    Case "string"
                        ' f is the quoted leaf itself, so its first and last characters are the
                        ' quotation marks.
                        cmmd = "\text{" & MIFstr2TeX(Mid(f, 2, Len(f) - 2)) & "}"    ' Remove quotation marks
                    Case "id"        ' Round-bracketed value
                        ' The bracket style is the digit in the argument's option prefix, read
                        ' before the recursive call strips it. "(*i1i*)…" gives style 1, meaning
                        ' square brackets.
                        If r.Item(1) Like "([*]i#i[*])*" Then bracketStyle = Mid(r.Item(1), 4, 1) Else bracketStyle = 0
                        Select Case bracketStyle
                            Case 0
                                cmmd = "\left(" & f & "\right)"
                            Case 1
                                cmmd = "\left[" & f & "\right]"
                            Case 2
                                cmmd = "\left\{" & f & "\right\}"
                        End Select
                    Case "lparen"
                        If r.Item(1) Like "([*]i#i[*])*" Then bracketStyle = Mid(r.Item(1), 4, 1) Else bracketStyle = 0
                        Select Case bracketStyle
                            Case 0
                                ' \right. is TeX's invisible delimiter, which lets a lone left
                                ' bracket still scale; rparen uses \left. the same way.
                                cmmd = "\left(" & f & "\right."
                            Case 1
                                cmmd = "\left[" & f & "\right."
                            Case 2
                                cmmd = "\left\{" & f & "\right."
                        End Select
                    Case "rparen"
                        If r.Item(1) Like "([*]i#i[*])*" Then bracketStyle = Mid(r.Item(1), 4, 1) Else bracketStyle = 0
                        Select Case bracketStyle
                            Case 0
                                cmmd = "\left." & f & "\right)"
                            Case 1
                                cmmd = "\left." & f & "\right]"
                            Case 2
                                cmmd = "\left." & f & "\right\}"
                        End Select
                    Case "abs"
                        ' Single-character content gets plain bars; longer content gets scaling
                        ' \left| \right| bars.
                        If Len(f) = 1 Then
                            cmmd = "| " & f & " |"
                        Else
                            cmmd = "\left| " & f & " \right|"
                        End If
                    Case "minus"
                        cmmd = "-" & f
                    Case "ucomma"
                        cmmd = "," & f
                    Case "pm", "mp", "exists", "forall"
                        cmmd = "\" & group & " " & f
                    Case "change"
                        cmmd = "\Delta{" & f & "}"
                    Case "var"
                        cmmd = "\delta{" & f & "}"
                    Case "diff"
                        cmmd = "d{" & f & "}"
                    Case "dagger"
                        cmmd = "{" & f & "}^{\dagger}"
                    Case "ast"
                        cmmd = "{" & f & "}^{\star}"
                    Case "fact"
                        cmmd = f & " !"
                    Case "oppartial"
                        ' The "\," is a placeholder that the binary "function" case later replaces
                        ' with the function being differentiated.
                        cmmd = "{\partial \, \over \partial " & f & "}"
                    Case "optotal"
                        cmmd = "{d \, \over d " & f & "}"
                    Case Else
                        ' Any other unary operator becomes a TeX command of the same name, so
                        ' sqrt«x» gives "\sqrt{x}".
                        cmmd = "\" & group & "{" & f & "}"
                End Select
            Case 2  ' (op) or [[(op)(args)][(arg)]] - binary operator or special case
                f = MIF2TeX(r.Item(1))
                f2 = MIF2TeX(r.Item(2))
                Select Case group
                    Case "comma"
                        cmmd = f & ", " & f2
                    Case "equal"
                        cmmd = f & " = " & f2
                    Case "greaterthan"
                        cmmd = f & " > " & f2
                    Case "lessthan"
                        cmmd = f & " < " & f2
                    Case "notequal"
                        cmmd = f & " \neq " & f2
                    Case "times"
                        cmmd = f & " " & f2
                    Case "plus"
                        ' A right operand that already starts with a sign gets no extra plus, so
                        ' "a" and "-b" give "a -b".
                        If Left(f2, 1) = "-" Or Left(f2, 3) = "\pm" Or Left(f2, 3) = "\mp" Then
                            cmmd = f & " " & f2
                        Else
                            cmmd = f & " + " & f2
                        End If
                    Case "cross"
                        cmmd = f & " \times " & f2
                    Case "fract"
                        ' Two single characters give an inline "a/b". Anything longer gets a
                        ' scaling slash, with \right. as an invisible partner.
                        If Len(f) = 1 And Len(f2) = 1 Then
                            cmmd = f & "/" & f2
                        Else
                            cmmd = f & " \left/ " & f2 & " \right."
                        End If
                    Case "function"
                        ' When the applied operator is a derivative, with or without an option
                        ' prefix, the operand is spliced into the fraction at the "\,". For f =
                        ' "{\partial \, \over \partial x}" and f2 = "f", this gives "{\partial f
                        ' \over \partial x}".
                        If r.Item(1) Like "oppartial*" Or r.Item(1) Like "([*]*[*])oppartial*" Or r.Item(1) Like "optotal*" Or r.Item(1) Like "([*]*[*])optotal*" Then
                            ' Perform topological snip
                            s = InStr(f, "\,")
                            cmmd = Left(f, s - 1) & f2 & Mid(f, s + 2)
                        Else
                            If Len(f2) = 1 Then
                                cmmd = f & "(" & f2 & ")"
                            Else
                                cmmd = f & " \left( " & f2 & " \right)"
                            End If
                        End If
                    Case "oppartial"
                        If Len(f2) = 1 Then
                            ' Here f is the variable and f2 the order, so oppartial with x and 2
                            ' gives "{\partial^2 \, \over \partial x}". The placeholder is still
                            ' there for the splice above.
                            cmmd = "{\partial^" & f2 & " \, \over \partial " & f & "}"
                        Else
                            cmmd = "{\partial^{" & f2 & "}\, \over \partial " & f & "}"
                        End If
                    Case "optotal"
                        If Len(f2) = 1 Then
                            cmmd = "{d^" & f2 & " \, \over d " & f & "}"
                        Else
                            cmmd = "{d^{" & f2 & "}\, \over d " & f & "}"
                        End If
                    Case "lim"
                        ' The first argument is the expression and the second the limit condition
                        ' written as subscript.
                        cmmd = "\lim_{" & f2 & "} " & f
                    Case "num"    ' SPECIAL CASE: Numeric variable or value
                        ' The result depends only on the second argument, a quoted value whose
                        ' quotation marks are dropped: "\"2\"" gives "2".
                        cmmd = Mid(f2, 2, Len(f2) - 2)
                    Case "power"
                        ' A one-character exponent needs no braces, as in "x^2"; longer ones are
                        ' braced, as in "x^{10}".
                        If Len(f2) = 1 Then           ' SPECIAL CASE: Excluded round-brackets
                            cmmd = f & "^" & f2
                        Else
                            cmmd = f & "^{" & f2 & "}"
                        End If
                    Case "substitution"
                        cmmd = "\left. " & f & " \right|_{" & f2 & "}"
                    Case Else
                        ' Any other binary operator becomes an infix TeX command of the same name
                        ' inside braces.
                        cmmd = "{" & f & " \" & group & " " & f2 & "}"
                End Select
            Case Else   ' Binary or n-ary operator
                Select Case group
                    Case "bigcap", "bigcup", "int", "oint", "prod", "sum"
                        ' Only the first three arguments are read: body, lower limit, upper limit.
                        ' For example, int with f, 0 and 1 gives "\int_{0}^{1} f".
                        cmmd = "\" & group & "_{" & MIF2TeX(r.Item(2)) & "}^{" & MIF2TeX(r.Item(3)) & "} " & MIF2TeX(r.Item(1))
                    Case Else       ' General binary operator
                        Select Case group
                            ' These cases only set the separator that the loop below puts between
                            ' all arguments.
                            Case "comma"
                                group = ", "
                            Case "equal"
                                group = " = "
                            Case "greaterthan"
                                group = " > "
                            Case "lessthan"
                                group = " < "
                            Case "notequal"
                                group = " \neq "
                            Case "times"
                                group = " "
                            Case "plus"            ' SPECIAL CASE: Variadic sum
                                cmmd = "{" & MIF2TeX(r.Item(1))
                                For c = 2 To r.Count
                                    ' Terms that begin with minus, pm or mp translate with their
                                    ' own leading sign, so only a space is inserted before them.
                                    If Left(r.Item(c), 5) = "minus" Or Left(r.Item(c), 2) = "pm" Or Left(r.Item(c), 2) = "mp" Then
                                        cmmd = cmmd & " " & MIF2TeX(r.Item(c))
                                    Else
                                        cmmd = cmmd & " + " & MIF2TeX(r.Item(c))
                                    End If
                                Next
                                cmmd &= "}"
                                Return cmmd
                            Case "indexes"         ' SPECIAL CASE: Variadic indices
                                ' The first two arguments are counts that are converted implicitly
                                ' to Integer; a non-numeric count throws. The base comes third,
                                ' then the lower indices, then the upper ones. With counts 1 and
                                ' 1, base x, lower i and upper 2, the result is "x_i^2".
                                UpperIndex = MIF2TeX(r.Item(1))
                                LowerIndex = MIF2TeX(r.Item(2))
                                cmmd = MIF2TeX(r.Item(3))
                                For c = 1 To LowerIndex
                                    f = MIF2TeX(r.Item(3 + c))
                                    If Len(f) = 1 Then
                                        cmmd = cmmd & "_" & f
                                    Else
                                        cmmd = cmmd & "_{" & f & "}"
                                    End If
                                Next
                                For c = 1 To UpperIndex
                                    f = MIF2TeX(r.Item(3 + LowerIndex + c))
                                    If Len(f) = 1 Then
                                        cmmd = cmmd & "^" & f
                                    Else
                                        cmmd = cmmd & "^{" & f & "}"
                                    End If
                                Next
                                Return cmmd
                            Case "char"            ' SPECIAL CASE - Prime
                                ' The first argument is re-wrapped as a char group to get the
                                ' symbol, and the third argument gives how many primes to append.
                                cmmd = MIF2TeX("char«" + r.Item(1) + "»")
                                primeCount = MIF2TeX(r.Item(3))
                                For c = 1 To primeCount
                                    cmmd = cmmd & "'"
                                Next
                                Return cmmd
                            Case "diacritical"      ' SPECIAL CASE - Vector and deviation
                                ' The base is the sixth argument and the prime count the second.
                                ' The first argument selects an accent: "4" gives \vec, "5" gives
                                ' \widehat, and any other value leaves the base unaccented.
                                cmmd = MIF2TeX(r.Item(6))
                                primeCount = MIF2TeX(r.Item(2))
                                For c = 1 To primeCount
                                    cmmd = cmmd & "'"
                                Next
                                f = MIF2TeX(r.Item(1))
                                Select Case f
                                    Case "4"
                                        cmmd = "\vec{" & cmmd & "}"
                                    Case "5"
                                        cmmd = "\widehat{" & cmmd & "}"
                                End Select
                                Return cmmd
                            Case "atop"
                                group = " \\ "
                            Case Else
                                ' Only operators without a mapping above are bracketed, through
                                ' openObj, so the whole chain stays one TeX group.
                                group = " \" & group & " "
                                openObj = True
                        End Select
                        cmmd = IIf(openObj, "{", "") + MIF2TeX(r.Item(1))
                        For c = 2 To r.Count
                            cmmd = cmmd & group & MIF2TeX(r.Item(c))
                        Next
                        cmmd += IIf(openObj, "}", "")
                End Select
        End Select

        MIF2TeX = cmmd

    End Function
    ''' <summary>
    ''' Works one character at a time, so the backslashes it inserts are never escaped again. For
    ''' example, "\alpha" becomes "\\alpha".
    ''' </summary>
    Private Function MIFencode(ByVal s As String) As String

        ' Encodes special characters in a string for FM MIF
        Dim encoded As String = ""

        For c As Integer = 1 To Len(s)
            Select Case Mid(s, c, 1)
                Case vbTab     '   Tab = "\t"
                    encoded &= "\t"
                Case ">"    ' Greater than = "\>"
                    encoded &= "\>"
                Case "\"    ' Backslash = "\\"
                    encoded &= "\\"
                Case "`"    ' Apostrophe left = "\Q"
                    encoded &= "\Q"
                Case "'"    ' Apostrophe right = "\q"
                    encoded &= "\q"
                Case Else
                    encoded &= Mid(s, c, 1)
            End Select
        Next

        MIFencode = encoded     ' Return MIF encoding value

    End Function
    ''' <summary>
    ''' Rewrites \xNN hex escapes in a MIF string. Code A1 becomes \textdegree and any other code
    ''' becomes "?" followed by its two hex digits. An escape preceded by a backslash is part of an
    ''' escaped backslash and is left alone.
    ''' </summary>
    Private Function MIFstr2TeX(ByVal s As String) As String

        Dim code, utfstr As String
        Dim c As Integer

        c = InStr(s, "\x")
        Do While c > 0
            ' Ignore unicode strings already in TeX form
            If c = 1 OrElse Mid(s, c - 1, 1) <> "\" Then
                ' Parse hex code substring
                code = UCase(Mid(s, c + 2, 2))
                Select Case code
                    Case "A1"
                        utfstr = "\textdegree "
                    Case Else
                        utfstr = "?" & code
                End Select
                ' The four characters of the escape are replaced and everything after them is
                ' kept. For "90\xa1 ", c is 3, and the result is "90\textdegree" followed by the
                ' inserted space and the original one.
                s = Left(s, c - 1) & utfstr & Mid(s, c + 4)
                ' This moves c to the last inserted character (3 + 12 − 1 = 14 in that example),
                ' so the next search starts after the replacement.
                c += Len(utfstr) - 1
            End If
            c = InStr(c + 1, s, "\x")
        Loop

        MIFstr2TeX = s

    End Function

End Module
