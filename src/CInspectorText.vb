Option Explicit On

Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop

''' <summary>
''' Puts a snippet into the body of the mail being written, through the Word editor that Outlook
''' hands out for it (the inspector's WordEditor, or the explorer's inline response editor). Each
''' insert answers True when the text went in.
''' </summary>
Public Class CInspectorText

  Public Function InsertTextAtCurrentPosition(ByVal inspector As Outlook.Inspector, ByVal text As String, ByVal rtf As String, ByVal bodyFormat As Outlook.OlBodyFormat, ByVal wordEditor As Word.Document) As Boolean
    Return InsertText(wordEditor.Application.Selection.Range, text, rtf, bodyFormat)
  End Function

  Public Function InsertTextAtStart(ByVal inspector As Outlook.Inspector, ByVal text As String, ByVal rtf As String, ByVal bodyFormat As Outlook.OlBodyFormat, ByVal wordEditor As Word.Document) As Boolean
    Return InsertText(wordEditor.Range(0, 0), text, rtf, bodyFormat)
  End Function

  Public Function InsertTextAtEnd(ByVal inspector As Outlook.Inspector, ByVal text As String, ByVal rtf As String, ByVal bodyFormat As Outlook.OlBodyFormat, ByVal wordEditor As Word.Document) As Boolean
    Dim myEnd As Integer = wordEditor.Content.End
    Return InsertText(wordEditor.Range(myEnd, myEnd), text, rtf, bodyFormat)
  End Function

  ''' <summary>
  ''' Puts the text just before the header of the quoted mail in a reply or forward, its line that
  ''' starts with "From:", and keeps that header on a line of its own. A new mail has no such
  ''' header, so the text goes at the bottom.
  ''' </summary>
  Public Function InsertTextBeforeNextEmailHeader(ByVal inspector As Outlook.Inspector, ByVal text As String, ByVal rtf As String, ByVal bodyFormat As Outlook.OlBodyFormat, ByVal wordEditor As Word.Document) As Boolean
    Dim myHeader As Match = Regex.Match(wordEditor.Content.Text, "(?<=^|[\r\n])From:")
    If Not myHeader.Success Then
      Return InsertTextAtEnd(inspector, text, rtf, bodyFormat, wordEditor)
    End If
    wordEditor.Range(myHeader.Index, myHeader.Index).InsertParagraphBefore()
    Return InsertText(wordEditor.Range(myHeader.Index, myHeader.Index), text, rtf, bodyFormat)
  End Function

  ''' <summary>A paragraph break at the top of the body.</summary>
  Public Sub InsertBreak(ByVal inspector As Outlook.Inspector, ByVal wordEditor As Word.Document)
    wordEditor.Range(0, 0).InsertParagraphBefore()
  End Sub

  ''' <summary>
  ''' Rich text goes in as formatted text, which Word takes from a file; plain text and the "Clear"
  ''' font (olFormatUnspecified) put in the plain text.
  ''' </summary>
  Private Function InsertText(ByVal range As Word.Range, ByVal text As String, ByVal rtf As String, ByVal bodyFormat As Outlook.OlBodyFormat) As Boolean
    If bodyFormat = Outlook.OlBodyFormat.olFormatRichText And rtf <> "" Then
      Dim myRtfFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".rtf")
      IO.File.WriteAllText(myRtfFile, rtf)
      Try
        range.InsertFile(myRtfFile)
      Finally
        IO.File.Delete(myRtfFile)
      End Try
    Else
      range.InsertAfter(text)
    End If
    Return True
  End Function

End Class
