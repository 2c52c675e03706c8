' Converts Markdown text into a WPF FlowDocument one line at a time. Each trimmed line is
' classified by its prefix as a heading, bullet, code line, rule or paragraph, and it becomes one
' block or one list item. Lines that carry text pass that text to AddInlineElements, which appends
' bold, inline code, link and italic inlines to the paragraph. The only state carried from one
' line to the next is the open bullet list: consecutive bullet lines share it, and any other line
' closes it.
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Text.RegularExpressions

Public Module MDParser

    Public Function ParseMarkdown(ByVal markdown As String) As FlowDocument
        Dim doc As New FlowDocument()

        ' Split markdown by newlines
        Dim lines() As String = markdown.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None)

        ' The list that the next bullet joins; Nothing makes the next bullet start a new List.
        ' vbCrLf is listed first in the split, so a CRLF pair counts as one break and not as a
        ' break plus an empty line, which would reset this.
        Dim currentList As List = Nothing

        ' Lines are trimmed before testing, so indentation is lost and an indented "- x" becomes a
        ' top-level bullet.
        For Each line As String In lines
            ' Remove leading/trailing spaces for simplicity
            line = line.Trim()

            ' Skip empty lines
            If String.IsNullOrWhiteSpace(line) Then
                currentList = Nothing ' End any current list if there is an empty line
                Continue For
            End If

            ' Handle headers (# H1, ## H2, ### H3)
            If line.StartsWith("# ") Then
                ' Each prefix test needs the trailing space, so "#Title" or "#### x" falls through
                ' to a plain paragraph. "## x" fails the "# " test because its second character is
                ' '#'.
                currentList = Nothing ' End any current list
                Dim para As New Paragraph() With {
                .FontSize = 24,
                .FontWeight = System.Windows.FontWeights.Bold,
                .Margin = New System.Windows.Thickness(0, 15, 0, 5)
            }
                AddInlineElements(para, line.Substring(2))
                doc.Blocks.Add(para)

            ElseIf line.StartsWith("## ") Then
                currentList = Nothing ' End any current list
                Dim para As New Paragraph() With {
                .FontSize = 20,
                .FontWeight = System.Windows.FontWeights.Bold,
                .Margin = New System.Windows.Thickness(0, 10, 0, 5)
            }
                AddInlineElements(para, line.Substring(3))
                doc.Blocks.Add(para)

            ElseIf line.StartsWith("### ") Then
                currentList = Nothing ' End any current list
                Dim para As New Paragraph() With {
                .FontSize = 16,
                .FontWeight = System.Windows.FontWeights.Bold,
                .Margin = New System.Windows.Thickness(0, 10, 0, 5)
            }
                AddInlineElements(para, line.Substring(4))
                doc.Blocks.Add(para)

                ' Handle list items (- List or * List)
            ElseIf line.StartsWith("- ") OrElse line.StartsWith("* ") Then
                ' The first bullet after a non-bullet line creates the List and adds it to the
                ' document at once, and later items are appended to it there.
                If currentList Is Nothing Then
                    currentList = New List() With {
                    .MarkerStyle = System.Windows.TextMarkerStyle.Disc,
                    .Margin = New System.Windows.Thickness(20, 0, 0, 0)
                }
                    doc.Blocks.Add(currentList)
                End If

                Dim item As New ListItem()
                Dim para As New Paragraph()
                ' "- " and "* " are both two characters long, so one Substring(2) serves either.
                ' "* a*" is a bullet with the text "a*", not italic, because this test runs before
                ' inline parsing.
                AddInlineElements(para, line.Substring(2))
                item.Blocks.Add(para)
                currentList.ListItems.Add(item)

                ' Handle code blocks (```code```)
            ElseIf line.StartsWith("```") Then
                currentList = Nothing ' End any current list
                ' Backticks are removed from both ends, so "```x = 1```" and "```x = 1" yield
                ' "x = 1". The text becomes a single styled Run with no inline parsing.
                Dim codeText As String = line.Trim("`"c)
                Dim codeRun As New Run(codeText) With {
                .FontFamily = New System.Windows.Media.FontFamily("Consolas"),
                .Background = System.Windows.Media.Brushes.Gainsboro,
                .Foreground = System.Windows.Media.Brushes.DarkRed
            }
                Dim codeParagraph As New Paragraph()
                codeParagraph.Inlines.Add(codeRun)
                doc.Blocks.Add(codeParagraph)

                ' Handle horizontal line (---)
            ElseIf line.StartsWith("---") Then
                ' "---" fails the "- " bullet test, so it reaches this branch, and any text after
                ' the dashes is dropped.
                currentList = Nothing ' End any current list
                Dim hr As New System.Windows.Shapes.Rectangle() With {
                .Height = 2,
                .Fill = System.Windows.Media.Brushes.Gainsboro,
                .Margin = New System.Windows.Thickness(0, 15, 0, 15)
            }
                ' A Rectangle is a UIElement, not a Block, so it is wrapped in a BlockUIContainer
                ' to sit among the paragraphs.
                doc.Blocks.Add(New BlockUIContainer(hr))

            Else
                ' Regular paragraph
                currentList = Nothing ' End any current list
                Dim para As New Paragraph() With {
                .Margin = New System.Windows.Thickness(0, 5, 0, 5)
            }
                AddInlineElements(para, line)
                doc.Blocks.Add(para)
            End If
        Next

        Return doc
    End Function

    ' Enhanced function to handle inline elements (bold, italic, inline code, links)
    Private Sub AddInlineElements(ByVal para As Paragraph, ByVal text As String)
        ' Regular expressions for bold text (**text**), italic text (*text*), inline code (`code`), and links [text](url)
        Dim inlinePattern As String = "(\*\*[^*]+\*\*)|(`[^`]+`)|(\[[^\]]+\]\([^)]+\))|(\*[^*]+\*)"
        ' Matches are found left to right without overlap. "**b**" is claimed by the bold branch
        ' at its first star before the italic branch could match "*b*" one character later. For
        ' example, "a **b** c" yields Run "a ", Bold "b", Run " c".
        Dim matches As MatchCollection = Regex.Matches(text, inlinePattern)

        Dim lastIndex As Integer = 0

        For Each m As Match In matches
            ' Add any text before the match as regular text
            If m.Index > lastIndex Then
                para.Inlines.Add(New Run(text.Substring(lastIndex, m.Index - lastIndex)))
            End If

            ' Process matched text
            Dim matchedText As String = m.Value

            If matchedText.StartsWith("**") AndAlso matchedText.EndsWith("**") Then
                ' Bold text
                para.Inlines.Add(New Bold(New Run(matchedText.Substring(2, matchedText.Length - 4))))
            ElseIf matchedText.StartsWith("`") AndAlso matchedText.EndsWith("`") Then
                ' Inline code (with background color)
                Dim codeRun As New Run(" " & matchedText.Substring(1, matchedText.Length - 2) & " ") With {
                .FontFamily = New System.Windows.Media.FontFamily("Consolas"),
                .Background = System.Windows.Media.Brushes.Gainsboro,
                .Foreground = System.Windows.Media.Brushes.DarkRed
            }
                para.Inlines.Add(codeRun)
            ElseIf matchedText.StartsWith("[") AndAlso matchedText.Contains("](") Then
                ' Links
                Dim linkMatch As Match = Regex.Match(matchedText, "\[(.*?)\]\((.*?)\)")
                If linkMatch.Success Then
                    ' The second pattern splits the label from the target, so "[Home](/home)"
                    ' gives the text "Home" and a relative NavigateUri "/home".
                    Dim link As New Hyperlink(New Run(linkMatch.Groups(1).Value)) With {
                    .NavigateUri = New System.Uri(linkMatch.Groups(2).Value, System.UriKind.RelativeOrAbsolute)
                }
                    para.Inlines.Add(link)
                End If
            ElseIf matchedText.StartsWith("*") AndAlso matchedText.EndsWith("*") Then
                ' Italic text
                para.Inlines.Add(New Italic(New Run(matchedText.Substring(1, matchedText.Length - 2))))
            End If

            ' This is advanced even when a branch adds nothing, so matched markup is never emitted
            ' again as plain text.
            lastIndex = m.Index + m.Length
        Next

        ' Add any remaining text after the last match
        If lastIndex < text.Length Then
            ' With no matches, lastIndex is still 0 and the whole text becomes one Run.
            para.Inlines.Add(New Run(text.Substring(lastIndex)))
        End If
    End Sub

End Module
