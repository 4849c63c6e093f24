' Converts a Markdown string into a WPF FlowDocument by scanning it one line at a time in Render.
' Render holds the pending paragraph, list items, table rows, code lines and formula lines as
' locals. Closure lambdas flush each of these into the document's blocks when a different kind of
' line arrives, and once more at the end. The Build* functions turn each collected group into a
' Paragraph, or into a BlockUIContainer around a styled Border. AddInline splits ordinary text
' into bold, italic, code and math runs, and AppendHighlighted colours code tokens using the
' Keywords table entry chosen by the fence's language tag.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports MeloongCore.Extensions

Namespace LORVARA
''' <summary>
''' 轻量级 Markdown → WPF 渲染器。
''' 支持：# 标题、**粗体**、*斜体*、`行内代码`、$公式$、> 引用、
''' 无序列表、表格、多行 ``` 代码块（含关键字高亮）。
''' </summary>
Public Class MdRenderer

    ''' <summary>
    ''' Keyed by the lower-case tag after the opening ``` fence, because Render lower-cases that tag
    ''' before BuildCodeBlock looks it up. Keyword matching is case-sensitive, so SQL words are
    ''' highlighted only in upper case. Tags missing from the table, such as "python" (only "py"
    ''' exists), still get string, number and comment colouring but no keywords.
    ''' </summary>
    Private Shared ReadOnly Keywords As New Dictionary(Of String, String()) From {
        {"cs", {"public", "private", "class", "namespace", "using", "static", "void", "int", "string", "bool", "return", "new", "if", "else", "for", "foreach", "while", "switch", "case", "break", "continue", "var", "const", "readonly", "async", "await", "try", "catch", "finally", "throw", "null", "true", "false", "this", "base", "override", "virtual", "interface", "enum", "struct", "delegate", "event", "get", "set", "object", "double", "float", "long", "short", "char", "byte", "decimal"}},
        {"vb", {"Public", "Private", "Class", "Module", "Sub", "Function", "Dim", "As", "If", "Then", "Else", "ElseIf", "End", "For", "Each", "Next", "While", "Do", "Loop", "Return", "New", "Try", "Catch", "Finally", "Throw", "Imports", "Namespace", "Shared", "ReadOnly", "Const", "Handles", "ByVal", "ByRef", "Optional", "Me", "Nothing", "True", "False", "AndAlso", "OrElse", "With", "Select", "Case", "In", "To", "Step", "Exit", "Continue", "Await", "Async", "Integer", "String", "Boolean", "Object", "Long", "Double", "Single"}},
        {"js", {"function", "const", "let", "var", "return", "if", "else", "for", "while", "do", "switch", "case", "break", "continue", "new", "class", "extends", "import", "export", "default", "try", "catch", "finally", "throw", "async", "await", "null", "undefined", "true", "false", "this", "typeof", "instanceof", "in", "of", "Number", "String", "Array", "Object", "Promise"}},
        {"ts", {"function", "const", "let", "var", "return", "if", "else", "for", "while", "new", "class", "extends", "implements", "interface", "import", "export", "default", "try", "catch", "async", "await", "null", "undefined", "true", "false", "this", "type", "enum", "readonly", "public", "private", "protected", "string", "number", "boolean", "any", "void"}},
        {"py", {"def", "class", "import", "from", "return", "if", "elif", "else", "for", "while", "in", "not", "and", "or", "None", "True", "False", "lambda", "with", "as", "try", "except", "finally", "raise", "yield", "async", "await", "global", "pass", "break", "continue", "is", "del", "print", "self", "range", "len", "str", "int", "float", "list", "dict", "set", "tuple"}},
        {"java", {"public", "private", "protected", "class", "interface", "void", "int", "String", "boolean", "return", "new", "if", "else", "for", "while", "switch", "case", "break", "continue", "static", "final", "extends", "implements", "try", "catch", "finally", "throw", "throws", "null", "true", "false", "this", "super", "import", "package", "enum", "abstract", "synchronized", "long", "double", "float", "char", "byte"}},
        {"json", {"true", "false", "null"}},
        {"cpp", {"#include", "int", "void", "char", "bool", "float", "double", "return", "if", "else", "for", "while", "class", "struct", "namespace", "using", "new", "delete", "public", "private", "protected", "virtual", "override", "const", "static", "template", "typename", "auto", "nullptr", "true", "false", "std", "string", "vector", "map", "cout", "cin"}},
        {"c", {"int", "void", "char", "float", "double", "return", "if", "else", "for", "while", "struct", "typedef", "enum", "#include", "printf", "sizeof", "const", "static", "NULL", "true", "false", "long", "unsigned", "signed", "switch", "case", "break"}},
        {"sql", {"SELECT", "FROM", "WHERE", "INSERT", "UPDATE", "DELETE", "CREATE", "TABLE", "JOIN", "LEFT", "RIGHT", "INNER", "ON", "GROUP", "BY", "ORDER", "LIMIT", "VALUES", "INTO", "SET", "AND", "OR", "NOT", "NULL", "PRIMARY", "KEY", "INDEX", "DROP", "ALTER", "DISTINCT", "COUNT", "SUM", "AVG", "MAX", "MIN", "AS", "HAVING", "UNION"}},
        {"bash", {"echo", "cd", "ls", "mkdir", "rm", "cp", "mv", "cat", "grep", "sudo", "apt", "yum", "pip", "npm", "git", "curl", "wget", "tar", "chmod", "chown", "export", "if", "then", "fi", "for", "done", "while", "do", "case", "esac"}},
        {"shell", {"echo", "cd", "ls", "mkdir", "rm", "cp", "mv", "cat", "grep", "sudo", "export", "if", "then", "fi", "for", "done"}}
    }

    ''' <summary>
    ''' 将 markdown 字符串渲染为 FlowDocument。
    ''' </summary>
    Public Shared Function Render(Text As String) As FlowDocument
        ' Zero page padding and a fixed 21-unit block line height give every line the same spacing
        ' regardless of run font size; the largest heading run is 19.
        Dim doc As New FlowDocument() With {
            .PagePadding = New Thickness(0),
            .FontSize = 14,
            .LineHeight = 21,
            .LineStackingStrategy = LineStackingStrategy.BlockLineHeight,
            .TextAlignment = TextAlignment.Left
        }
        ' Null or empty input yields an empty but already styled document rather than Nothing.
        If String.IsNullOrEmpty(Text) Then Return doc

        ' Normalises CRLF and lone CR to LF first, so every later check sees one line per element
        ' whatever the source platform.
        Dim lines = Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)

        ' The paragraph currently being filled; consecutive plain text lines append to it until a
        ' blank line or a block element closes it.
        Dim currentPara As Paragraph = Nothing
        ' Language tag of the open code fence; it is set when the fence opens and cleared by
        ' CloseCode.
        Dim codeLang As String = ""
        Dim codeLines As New List(Of String)
        ' Pending bullet text; blank lines do not flush it, so items separated by empty lines
        ' still form one list.
        Dim listItems As New List(Of String)
        Dim tableRows As New List(Of String())
        Dim formulaLines As New List(Of String)
        ' Mode flags: while inCode every line is raw code, and while inFormula every line is
        ' formula text until a line ending in $$.
        Dim inCode As Boolean = False
        Dim inFormula As Boolean = False

        ' Each Close lambda captures the locals above and mutates them directly. They are called
        ' before adding any new block, so pending content lands in the document ahead of that
        ' block.
        Dim CloseParagraph = Sub()
                                 ' A paragraph with no inlines is dropped instead of adding an
                                 ' empty block.
                                 If currentPara IsNot Nothing AndAlso currentPara.Inlines.Count > 0 Then
                                     doc.Blocks.Add(currentPara)
                                 End If
                                 currentPara = Nothing
                             End Sub

        Dim CloseList = Sub()
                            If listItems.Count > 0 Then
                                doc.Blocks.Add(BuildList(listItems))
                                listItems.Clear()
                            End If
                        End Sub

        Dim CloseTable = Sub()
                             If tableRows.Count > 0 Then
                                 doc.Blocks.Add(BuildTable(tableRows))
                                 tableRows.Clear()
                             End If
                         End Sub

        ' CloseFormula also clears inFormula, so it both ends a multi-line formula and finalises
        ' one left open at the end of input.
        Dim CloseFormula = Sub()
                               If formulaLines.Count > 0 Then
                                   doc.Blocks.Add(BuildFormula(String.Join(vbLf, formulaLines)))
                                   formulaLines.Clear()
                               End If
                               inFormula = False
                           End Sub

        ' An empty fenced block produces no block at all; inCode is reset either way.
        Dim CloseCode = Sub()
                            If codeLines.Count > 0 Then
                                doc.Blocks.Add(BuildCodeBlock(codeLang, String.Join(vbLf, codeLines)))
                                codeLines.Clear()
                                codeLang = ""
                            End If
                            inCode = False
                        End Sub

        ' 遍历每一行
        For Each line In lines
            ' Markers are detected on the trimmed line, but code, formula and paragraph text keep
            ' the original line with its indentation.
            Dim trimmed = line.Trim()

            ' 公式块内：累积 $$ 到 $$ 之间的行（先检查，避免吃掉结尾的 $$）
            If inFormula Then
                ' Checked before everything else, so fences, headings or list markers inside $$
                ' ... $$ are kept as formula text. A closing line like "x+1$$" contributes "x+1"
                ' before closing.
                If trimmed.EndsWith("$$") Then
                    If trimmed <> "$$" Then formulaLines.Add(trimmed.Substring(0, trimmed.Length - 2))
                    CloseFormula()
                Else
                    ' Interior formula lines are stored untrimmed, while the closing line's
                    ' content is trimmed.
                    formulaLines.Add(line)
                End If
                Continue For
            End If

            ' 单行公式：$$...$$
            If Not inCode AndAlso trimmed.StartsWith("$$") AndAlso trimmed.EndsWith("$$") AndAlso trimmed.Length > 4 Then
                CloseParagraph() : CloseList() : CloseTable()
                doc.Blocks.Add(BuildFormula(trimmed.Substring(2, trimmed.Length - 4)))
                Continue For
            End If
            ' A bare $$ line opens a multi-line formula; the lines after it are consumed by the
            ' inFormula branch above.
            If Not inCode AndAlso trimmed = "$$" Then
                CloseParagraph() : CloseList() : CloseTable()
                inFormula = True
                Continue For
            End If

            ' 代码块开始或结束
            If trimmed.StartsWith("```") Then
                CloseParagraph() : CloseList() : CloseTable() : CloseFormula()
                If inCode Then
                    CloseCode()
                Else
                    codeLang = trimmed.Substring(3).Trim().ToLower()
                    inCode = True
                End If
                Continue For
            End If
            ' Inside a fence every line is kept verbatim, so none of the Markdown checks below
            ' apply to code.
            If inCode Then
                ' 代码块内所有行均属于代码
                codeLines.Add(line)
                Continue For
            End If

            ' 分隔线
            If (trimmed = "---" OrElse trimmed = "***") OrElse trimmed = "___" Then
                CloseParagraph() : CloseList() : CloseTable()
                doc.Blocks.Add(New Paragraph(New Run("────────────────────────")) With {
                    .Foreground = New SolidColorBrush(Color.FromRgb(190, 190, 190)),
                    .FontSize = 11,
                    .Margin = New Thickness(0, 4, 0, 4),
                    .TextAlignment = TextAlignment.Center
                })
                Continue For
            End If

            ' 标题
            If trimmed.StartsWith("### ") Then
                CloseParagraph() : CloseList() : CloseTable()
                doc.Blocks.Add(BuildHeading(trimmed.Substring(4), 3))
                Continue For
            ElseIf trimmed.StartsWith("## ") Then
                CloseParagraph() : CloseList() : CloseTable()
                doc.Blocks.Add(BuildHeading(trimmed.Substring(3), 2))
                Continue For
            ElseIf trimmed.StartsWith("# ") Then
                CloseParagraph() : CloseList() : CloseTable()
                doc.Blocks.Add(BuildHeading(trimmed.Substring(2), 1))
                Continue For
            End If

            ' 引用块
            If trimmed.StartsWith(">") Then
                CloseParagraph() : CloseList() : CloseTable()
                doc.Blocks.Add(BuildQuote(trimmed.Substring(1).TrimStart()))
                Continue For
            End If

            ' 无序列表
            If trimmed.StartsWith("- ") OrElse trimmed.StartsWith("* ") OrElse trimmed.StartsWith("+ ") Then
                CloseParagraph()
                listItems.Add(trimmed.Substring(2).Trim())
                Continue For
            End If
            ' A lone marker with no list in progress is dropped silently. If a list is open, the
            ' marker closes the list and is then rendered as text.
            If (trimmed = "-" OrElse trimmed = "*" OrElse trimmed = "+") AndAlso listItems.Count = 0 Then
                Continue For
            End If

            ' 非空的非列表行，关闭列表
            If listItems.Count > 0 AndAlso trimmed <> "" Then CloseList()

            ' 表格行
            If trimmed.StartsWith("|") AndAlso trimmed.EndsWith("|") Then
                ' The separator test passes only when every cell is dashes, optionally with
                ' colons, and at least one cell has a dash. For example "|---|:--:|" is skipped,
                ' while "||" becomes a data row with one empty cell.
                CloseParagraph() : CloseList()
                ' 拆分列
                Dim cols = trimmed.Trim("|"c) _
                    .Split("|"c).Select(Function(c) c.Trim()).ToArray()
                ' 跳过分隔行（如 ---|---）
                If cols.All(Function(c) c.Replace(":", "").Trim().All(Function(ch) ch = "-"c)) AndAlso
                   cols.Any(Function(c) c.Contains("-")) Then Continue For
                tableRows.Add(cols)
                Continue For
            Else
                ' 非表格行，关闭表格
                If tableRows.Count > 0 AndAlso Not trimmed.StartsWith("|") Then
                    CloseTable()
                End If
            End If

            ' 空行
            If trimmed = "" Then
                CloseParagraph()
                Continue For
            End If

            ' 普通文本行
            If currentPara Is Nothing Then
                currentPara = New Paragraph() With {.Margin = New Thickness(0, 3, 0, 3)}
            End If
            ' Lines are appended with nothing inserted between them, so "a" followed by "b"
            ' renders as "ab" in one paragraph.
            AddInline(currentPara, line)
        Next

        ' 结尾：关闭所有未关闭的块
        CloseParagraph() : CloseList() : CloseTable() : CloseCode() : CloseFormula()
        Return doc
    End Function

    ''' <summary>
    ''' 创建一个标题段落。
    ''' </summary>
    Private Shared Function BuildHeading(Text As String, Level As Integer) As Block
        Dim para As New Paragraph() With {.Margin = New Thickness(0, 8, 0, 4)}
        Dim run As New Run(Text)
        ' Levels 1 and 2 are bold at 19 and 16; level 3 is semibold at the body size of 14. Only
        ' these three levels are ever passed in.
        Select Case Level
            Case 1
                run.FontSize = 19
                run.FontWeight = FontWeights.Bold
            Case 2
                run.FontSize = 16
                run.FontWeight = FontWeights.Bold
            Case 3
                run.FontSize = 14
                run.FontWeight = FontWeights.SemiBold
        End Select
        ' Reads a brush from application resources, so rendering needs a running Application whose
        ' resources hold "ColorBrush2" as a SolidColorBrush; otherwise the lookup or cast throws.
        run.Foreground = DirectCast(Application.Current.Resources("ColorBrush2"), SolidColorBrush)
        para.Inlines.Add(run)
        Return para
    End Function

    ''' <summary>
    ''' 创建一个无序列表 Block。
    ''' </summary>
    Private Shared Function BuildList(Items As List(Of String)) As Block
        ' The whole list is one paragraph, with items separated by LF runs, so bullets are not a
        ' WPF List and item text gets no inline styling.
        Dim para As New Paragraph() With {.Margin = New Thickness(4, 2, 0, 4)}
        Dim first = True
        For Each item In Items
            If Not first Then para.Inlines.Add(New Run(vbLf))
            first = False
            para.Inlines.Add(New Run("•  " & item))
        Next
        Return para
    End Function

    ''' <summary>
    ''' 创建一个引用块 Block。
    ''' </summary>
    Private Shared Function BuildQuote(Text As String) As Block
        ' Quotes, formulas, tables and code use a Border hosted in a BlockUIContainer; the text is
        ' a plain TextBlock, so inline Markdown inside it is not interpreted.
        Dim border As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(238, 243, 250)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(19, 112, 243)),
            .BorderThickness = New Thickness(3, 0, 0, 0),
            .CornerRadius = New CornerRadius(0, 4, 4, 0),
            .Padding = New Thickness(10, 6, 10, 6),
            .Margin = New Thickness(0, 4, 0, 6)
        }
        Dim tb As New TextBlock() With {
            .Text = Text,
            .TextWrapping = TextWrapping.Wrap,
            .FontStyle = FontStyles.Italic,
            .FontSize = 13,
            .Foreground = New SolidColorBrush(Color.FromRgb(90, 90, 90))
        }
        border.Child = tb
        Return New BlockUIContainer(border)
    End Function

    ''' <summary>
    ''' 创建一个公式块 Block。
    ''' </summary>
    Private Shared Function BuildFormula(Text As String) As Block
        Dim border As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(247, 248, 252)),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10, 8, 10, 8),
            .Margin = New Thickness(0, 4, 0, 6)
        }
        ' Formula text is shown as typed, with no TeX layout; only the font, italics and colour
        ' set it apart.
        Dim tb As New TextBlock() With {
            .Text = Text,
            .FontFamily = New FontFamily("Cambria Math, Times New Roman"),
            .FontSize = 14,
            .FontStyle = FontStyles.Italic,
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = New SolidColorBrush(Color.FromRgb(20, 60, 120))
        }
        border.Child = tb
        Return New BlockUIContainer(border)
    End Function

    ''' <summary>
    ''' 创建一个表格块 Block。
    ''' </summary>
    Private Shared Function BuildTable(Rows As List(Of String())) As Block
        Dim border As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(245, 247, 250)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(220, 224, 230)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10, 8, 10, 8),
            .Margin = New Thickness(0, 4, 0, 6)
        }
        ' Rows are joined with a box-drawing separator in a monospace font rather than a WPF
        ' Table, so columns line up only when cells have similar widths.
        Dim tb As New TextBlock() With {
            .FontFamily = New FontFamily("Consolas"),
            .FontSize = 12.5,
            .TextWrapping = TextWrapping.Wrap
        }
        Dim first = True
        For Each row In Rows
            ' An LF run separates rows, giving one visual line per row.
            If Not first Then tb.Inlines.Add(New Run(vbLf))
            first = False
            tb.Inlines.Add(New Run(String.Join("  │  ", row)))
        Next
        border.Child = tb
        Return New BlockUIContainer(border)
    End Function

    ''' <summary>
    ''' 创建一个代码块 Block。
    ''' </summary>
    Private Shared Function BuildCodeBlock(Lang As String, Code As String) As Block
        Dim border As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(24, 26, 34)),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(12, 9, 12, 9),
            .Margin = New Thickness(0, 5, 0, 7)
        }
        Dim tb As New TextBlock() With {
            .FontFamily = New FontFamily("Consolas"),
            .FontSize = 13,
            .TextWrapping = TextWrapping.Wrap
        }
        Dim langKeywords As String() = Nothing
        ' An empty tag or one not in Keywords passes Nothing, which AppendHighlighted treats as
        ' "no keywords".
        If Lang <> "" AndAlso Keywords.ContainsKey(Lang) Then langKeywords = Keywords(Lang)
        AppendHighlighted(tb, Code, langKeywords)
        border.Child = tb
        Return New BlockUIContainer(border)
    End Function

    ''' <summary>
    ''' 向 TextBlock 追加带语法高亮的代码行。
    ''' </summary>
    Private Shared Sub AppendHighlighted(Container As TextBlock, Code As String, KeywordSet As String())
        Dim keywordBrush = New SolidColorBrush(Color.FromRgb(94, 177, 255))
        Dim stringBrush = New SolidColorBrush(Color.FromRgb(255, 196, 108))
        Dim numberBrush = New SolidColorBrush(Color.FromRgb(121, 222, 142))
        Dim commentBrush = New SolidColorBrush(Color.FromRgb(140, 148, 158))
        Dim defaultBrush = New SolidColorBrush(Color.FromRgb(215, 219, 226))
        Dim spaceBrush = New SolidColorBrush(Color.FromRgb(230, 233, 240))

        ' The code was joined with LF in CloseCode, so splitting restores the original lines.
        Dim codeLines = Code.Split(vbLf)

        ' 正则：匹配字符串字面量、数字、单词
        Dim rxToken = New Regex("(""([^""\\]|\\.)*""|'([^'\\]|\\.)*'|`[^`]*`|\b\d+(\.\d+)?\b|\b[A-Za-z_][A-Za-z0-9_]*\b)")

        ' 注释前缀
        Dim commentPrefixes = New String() {"//", "#", "--", "'"}

        For Each line In codeLines
            ' 注释检查
            Dim trimmed = line.TrimStart()
            Dim isComment = False
            ' A line whose first non-space text starts with any of these prefixes is coloured as a
            ' whole comment, whatever the language tag. Trailing comments after code are not
            ' detected.
            For Each pfx In commentPrefixes
                If trimmed.StartsWith(pfx) Then
                    isComment = True
                    Exit For
                End If
            Next
            If isComment Then
                ' The newline is appended inside the same run, keeping the comment line's layout
                ' identical to the code-line path.
                Container.Inlines.Add(New Run(line & vbLf) With {.Foreground = commentBrush, .FontStyle = FontStyles.Italic})
                Continue For
            End If

            ' 按 token 逐一高亮
            Dim lastPos = 0
            For Each m As Match In rxToken.Matches(line)
                ' Text between the previous match and this one is emitted unchanged so no
                ' characters are lost.
                If m.Index > lastPos Then
                    Container.Inlines.Add(New Run(line.Substring(lastPos, m.Index - lastPos)) With {.Foreground = defaultBrush})
                End If
                ' Group 1 wraps the whole pattern, so it equals the full match text.
                Dim token = m.Groups(1).Value
                Dim brush As Brush = defaultBrush
                ' Strings win over numbers, and numbers over keywords; identifiers never start
                ' with a digit, so "int" can only be a keyword or default.
                If token.StartsWith("""") OrElse token.StartsWith("'") OrElse token.StartsWith("`") Then
                    brush = stringBrush
                ElseIf token.Length > 0 AndAlso Char.IsDigit(token(0)) Then
                    brush = numberBrush
                ElseIf KeywordSet IsNot Nothing AndAlso KeywordSet.Contains(token) Then
                    brush = keywordBrush
                End If
                Container.Inlines.Add(New Run(token) With {.Foreground = brush})
                ' Advancing past the match lets the next gap or the tail after the loop pick up
                ' the remaining text.
                lastPos = m.Index + m.Length
            Next
            If lastPos < line.Length Then
                Container.Inlines.Add(New Run(line.Substring(lastPos)) With {.Foreground = defaultBrush})
            End If
            ' Every line, including the last, ends with an LF run, so each code block ends with a
            ' newline.
            Container.Inlines.Add(New Run(vbLf) With {.Foreground = spaceBrush})
        Next
    End Sub

    ''' <summary>
    ''' 向 Paragraph 添加带行内样式(**粗体**, *斜体*, `代码`, $公式$)的文本。
    ''' </summary>
    Private Shared Sub AddInline(Para As Paragraph, Text As String)
        ' 使用捕获组，使 Split 保留分隔符
        Dim inlineRx As String = "(\*\*.+?\*\*|\*.+?\*|`[^`]+`|\$[^\$]+\$)"
        ' Regex.Split keeps the captured delimiters as separate parts, so "a **b** c" yields "a ",
        ' "**b**" and " c".
        Dim parts = Regex.Split(Text, inlineRx)
        For Each part In parts
            ' Split yields empty strings when a match sits at the start or end of the text; these
            ' are skipped.
            If part = "" Then Continue For
            ' The length check needs content between the markers. The regex already places **
            ' before *, so "**b**" arrives whole rather than as two italic parts.
            If part.StartsWith("**") AndAlso part.EndsWith("**") AndAlso part.Length > 4 Then
                Para.Inlines.Add(New Run(part.Substring(2, part.Length - 4)) With {.FontWeight = FontWeights.Bold})
            ElseIf part.StartsWith("`") AndAlso part.EndsWith("`") AndAlso part.Length > 2 Then
                Para.Inlines.Add(New Span(New Run(part.Substring(1, part.Length - 2)) With {.Foreground = Brushes.DarkRed}) With {
                    .Background = New SolidColorBrush(Color.FromRgb(238, 240, 244)),
                    .FontFamily = New FontFamily("Consolas"),
                    .FontSize = 12.5
                })
            ElseIf part.StartsWith("*") AndAlso part.EndsWith("*") AndAlso part.Length > 2 AndAlso Not part.StartsWith("**") Then
                Para.Inlines.Add(New Run(part.Substring(1, part.Length - 2)) With {.FontStyle = FontStyles.Italic})
            ElseIf part.StartsWith("$") AndAlso part.EndsWith("$") AndAlso part.Length > 2 Then
                Para.Inlines.Add(New Run(part.Substring(1, part.Length - 2)) With {
                    .FontFamily = New FontFamily("Cambria Math"),
                    .FontStyle = FontStyles.Italic,
                    .FontSize = 13.5,
                    .Foreground = New SolidColorBrush(Color.FromRgb(20, 60, 120))
                })
            Else
                ' Unstyled text, and any part whose markers failed the checks above, is added as a
                ' plain run.
                Para.Inlines.Add(New Run(part))
            End If
        Next
    End Sub

End Class
End Namespace
