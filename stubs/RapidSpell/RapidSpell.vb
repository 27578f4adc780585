' Stands in for Com.Keyoti.RapidSpell, the web spell checker that NetWebMail uses:
' RapidSpellWebLauncher (E.compose: a button that opens the spell-check popup for a text field) and
' RapidSpellWeb (popuprs.aspx, pinSpell.aspx: the popup that lists the misspelt words of the text with
' suggestions and writes the corrected text back), with LanguageType, RSButton and UserDictionary.
' Words are checked with Hunspell (NuGet WeCantSpell.Hunspell) and Debian's dictionaries in
' /usr/share/hunspell (hunspell-en-us; a language whose dictionary is missing falls back to en_US).
'
' The launcher posts these form fields to its popup page (PopupPage, default "popuprs.aspx"), in a
' window of its own; the popup posts them back to itself:
'   RSText            the text to check (value of the element TextControlID names)
'   RSField           client id of that element, which gets the corrected text on Done
'   RSLanguage        a LanguageType name (the launcher's LanguageParser)
'   RSWarnDuplicates  "1" to flag a word repeated right after itself
' The popup shows one drop-down RSWord<n> per flagged word (keep it, or a suggestion) and a Done
' submit button named RSDone; on Done it applies the choices and sets the opener's element.

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports WeCantSpell.Hunspell

Namespace Com.Keyoti.RapidSpell

    Public Enum LanguageType
        USEnglish
        German
        Spanish
        French
        Italian
    End Enum

    ''' <summary>The launcher's button: its CSS class and caption (kept in the launcher's view state).</summary>
    Public Class RSButton
        Private ReadOnly mState As StateBag

        Friend Sub New(ByVal state As StateBag)
            mState = state
        End Sub

        Public Property CssClass As String
            Get
                Return CStr(mState("ButtonCssClass"))
            End Get
            Set(ByVal value As String)
                mState("ButtonCssClass") = value
            End Set
        End Property

        Public Property Value As String
            Get
                Dim v As Object = mState("ButtonValue")
                Return If(v Is Nothing, "Check Spelling", CStr(v))
            End Get
            Set(ByVal value As String)
                mState("ButtonValue") = value
            End Set
        End Property
    End Class

    ''' <summary>Words the user accepts besides the dictionary's: a text file, one word a line.</summary>
    Public Class UserDictionary
        Public Property dictFile As String

        Friend Function Words() As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Not String.IsNullOrEmpty(dictFile) AndAlso File.Exists(dictFile) Then
                For Each line As String In File.ReadAllLines(dictFile)
                    If line.Trim() <> "" Then result.Add(line.Trim())
                Next
            End If
            Return result
        End Function
    End Class

    Public Class RapidSpellWebLauncher
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Input)
        End Sub

        Public ReadOnly Property Button As RSButton
            Get
                Return New RSButton(ViewState)
            End Get
        End Property

        Public Property LicenseKey As String
            Get
                Return CStr(ViewState("LicenseKey"))
            End Get
            Set(ByVal value As String)
                ViewState("LicenseKey") = value
            End Set
        End Property

        ''' <summary>Flag a word written twice in a row.</summary>
        Public Property WarnDuplicates As Boolean
            Get
                Return CBool(If(ViewState("WarnDuplicates"), False))
            End Get
            Set(ByVal value As Boolean)
                ViewState("WarnDuplicates") = value
            End Set
        End Property

        ''' <summary>Kept only: words are checked with the Hunspell dictionary of LanguageParser.</summary>
        Public Property DictFile As String

        ''' <summary>Kept only: the popup page sets its own UserDictionary.</summary>
        Public Property UserDictionaryFile As String

        ''' <summary>Kept only: the popup's texts are in English.</summary>
        Public Property GuiLanguage As LanguageType

        ''' <summary>Language the popup checks the words in.</summary>
        Public Property LanguageParser As LanguageType
            Get
                Return CType(If(ViewState("LanguageParser"), LanguageType.USEnglish), LanguageType)
            End Get
            Set(ByVal value As LanguageType)
                ViewState("LanguageParser") = value
            End Set
        End Property

        ''' <summary>ID of the text control (TextBox, FreeTextBox, ...) whose text is checked; set in markup.</summary>
        Public Property TextControlID As String
            Get
                Return CStr(ViewState("TextControlID"))
            End Get
            Set(ByVal value As String)
                ViewState("TextControlID") = value
            End Set
        End Property

        ''' <summary>URL of the page holding the RapidSpellWeb control.</summary>
        Public Property PopupPage As String
            Get
                Return CStr(If(ViewState("PopupPage"), "popuprs.aspx"))
            End Get
            Set(ByVal value As String)
                ViewState("PopupPage") = value
            End Set
        End Property

        Private Function FieldClientID() As String
            Dim target As Control = If(String.IsNullOrEmpty(TextControlID), Nothing, NamingContainer.FindControl(TextControlID))
            Return If(target Is Nothing, TextControlID, target.ClientID)
        End Function

        ''' <summary>Registers popUpCheckSpelling&lt;ID&gt;(), which E.compose's FreeTextBox button also calls.</summary>
        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Dim js As New StringBuilder()
            js.Append("function popUpCheckSpelling" & ID & "(name) {" & vbLf)
            js.Append(" var t = document.getElementById('" & HttpUtility.JavaScriptStringEncode(FieldClientID()) & "'); if (!t) return;" & vbLf)
            js.Append(" var w = 'rsPopup" & ID & "'; window.open('', w, 'width=520,height=480,resizable=yes,scrollbars=yes');" & vbLf)
            js.Append(" var f = document.createElement('form'); f.method = 'post'; f.target = w;" & vbLf)
            js.Append(" f.action = '" & HttpUtility.JavaScriptStringEncode(ResolveClientUrl(PopupPage)) & "';" & vbLf)
            js.Append(" var add = function (n, v) { var i = document.createElement('textarea'); i.name = n; i.value = v; i.style.display = 'none'; f.appendChild(i); };" & vbLf)
            js.Append(" add('RSText', t.value); add('RSField', t.id);" & vbLf)
            js.Append(" add('RSLanguage', '" & LanguageParser.ToString() & "'); add('RSWarnDuplicates', '" & If(WarnDuplicates, "1", "0") & "');" & vbLf)
            js.Append(" document.body.appendChild(f); f.submit(); document.body.removeChild(f);" & vbLf)
            js.Append("}" & vbLf)
            Page.ClientScript.RegisterClientScriptBlock(GetType(RapidSpellWebLauncher), "rs" & ClientID, js.ToString(), True)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            If String.IsNullOrEmpty(CssClass) AndAlso Not String.IsNullOrEmpty(Button.CssClass) Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, Button.CssClass)
            End If
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "button")
            writer.AddAttribute(HtmlTextWriterAttribute.Value, Button.Value)
            writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "popUpCheckSpelling" & ID & "('');return false;")
        End Sub

    End Class

    Public Class RapidSpellWeb
        Inherits WebControl

        Private Shared ReadOnly Dictionaries As New Dictionary(Of String, WordList)
        Private Shared ReadOnly Tokens As New Regex("<[^>]*>|&#?\w+;|\S+@\S+|\w+://\S+|[\p{L}\p{N}_']+")

        Private Class Flag
            Public Index As Integer
            Public Word As String
            Public Duplicate As Boolean
            Public Suggestions As List(Of String)
        End Class

        Public Property LicenseKey As String
        Public Property UserDictionary As UserDictionary

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        ''' <summary>Hunspell dictionary for a language, loaded once; en_US when that language's is not installed.</summary>
        Private Shared Function GetWordList(ByVal language As LanguageType) As WordList
            Dim code As String = "en_US"
            Select Case language
                Case LanguageType.German : code = "de_DE"
                Case LanguageType.Spanish : code = "es_ES"
                Case LanguageType.French : code = "fr_FR"
                Case LanguageType.Italian : code = "it_IT"
            End Select
            If Not File.Exists("/usr/share/hunspell/" & code & ".dic") Then code = "en_US"
            SyncLock Dictionaries
                If Not Dictionaries.ContainsKey(code) Then
                    Dictionaries(code) = WordList.CreateFromFiles("/usr/share/hunspell/" & code & ".dic")
                End If
                Return Dictionaries(code)
            End SyncLock
        End Function

        ''' <summary>Misspelt words (and repeated words, if asked), in text order; HTML tags, entities, addresses and numbers are skipped.</summary>
        Private Function Check(ByVal text As String, ByVal language As LanguageType, ByVal warnDuplicates As Boolean) As List(Of Flag)
            Dim words As WordList = GetWordList(language)
            Dim accepted As HashSet(Of String) = If(UserDictionary Is Nothing, New HashSet(Of String)(), UserDictionary.Words())
            Dim flags As New List(Of Flag)
            Dim previous As String = Nothing
            Dim previousEnd As Integer = 0
            For Each m As Match In Tokens.Matches(text)
                Dim word As String = m.Value.Trim("'"c)
                If word = "" OrElse "<&".IndexOf(m.Value(0)) >= 0 OrElse m.Value.Contains("@") OrElse m.Value.Contains("://") Then
                    previous = Nothing
                    Continue For
                End If
                Dim index As Integer = m.Index + m.Value.IndexOf(word)
                If Regex.IsMatch(word, "[\p{N}_]") Then
                    previous = Nothing
                ElseIf warnDuplicates AndAlso previous IsNot Nothing AndAlso String.Equals(previous, word, StringComparison.OrdinalIgnoreCase) AndAlso text.Substring(previousEnd, index - previousEnd).Trim() = "" Then
                    flags.Add(New Flag With {.Index = index, .Word = word, .Duplicate = True, .Suggestions = New List(Of String)})
                ElseIf Not accepted.Contains(word) AndAlso Not words.Check(word) Then
                    Dim suggestions As New List(Of String)(words.Suggest(word))
                    If suggestions.Count > 8 Then suggestions.RemoveRange(8, suggestions.Count - 8)
                    flags.Add(New Flag With {.Index = index, .Word = word, .Suggestions = suggestions})
                End If
                previous = word
                previousEnd = index + word.Length
            Next
            Return flags
        End Function

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim text As String = Posted("RSText")
            Dim field As String = Posted("RSField")
            Dim language As LanguageType = LanguageType.USEnglish
            [Enum].TryParse(Posted("RSLanguage"), language)
            Dim flags As List(Of Flag) = Check(text, language, Posted("RSWarnDuplicates") = "1")

            If Page.Request.Form("RSDone") IsNot Nothing Then
                ' Apply the choices from the end backwards so earlier indexes stay valid.
                For n As Integer = flags.Count - 1 To 0 Step -1
                    Dim choice As String = Page.Request.Form("RSWord" & n)
                    If choice Is Nothing OrElse choice = flags(n).Word Then Continue For
                    Dim start As Integer = flags(n).Index
                    Dim length As Integer = flags(n).Word.Length
                    If choice = "" Then
                        ' Deleting a repeated word also drops the space before it.
                        Do While start > 0 AndAlso Char.IsWhiteSpace(text(start - 1))
                            start -= 1 : length += 1
                        Loop
                    End If
                    text = text.Substring(0, start) & choice & text.Substring(start + length)
                Next
                writer.Write("<p>Spelling check complete.</p>")
                writer.Write("<textarea id=""RSResult"" name=""RSResult"" style=""display:none"">" & vbLf & HttpUtility.HtmlEncode(text) & "</textarea>")
                writer.Write("<script type=""text/javascript"">var o = window.opener && window.opener.document.getElementById('" &
                             HttpUtility.JavaScriptStringEncode(field) & "'); if (o) o.value = document.getElementById('RSResult').value; window.close();</script>")
                Return
            End If

            For Each name As String In New String() {"RSText", "RSField", "RSLanguage", "RSWarnDuplicates"}
                writer.Write("<textarea name=""" & name & """ style=""display:none"">" & vbLf & HttpUtility.HtmlEncode(Posted(name)) & "</textarea>")
            Next
            If flags.Count = 0 Then
                writer.Write("<p>No spelling errors were found.</p>")
            Else
                writer.Write("<table>")
                For n As Integer = 0 To flags.Count - 1
                    Dim f As Flag = flags(n)
                    writer.Write("<tr><td><b>" & HttpUtility.HtmlEncode(f.Word) & "</b>" & If(f.Duplicate, " (repeated)", "") & "</td><td><select name=""RSWord" & n & """>")
                    writer.Write("<option value=""" & HttpUtility.HtmlAttributeEncode(f.Word) & """>" & HttpUtility.HtmlEncode(f.Word) & " (keep)</option>")
                    If f.Duplicate Then writer.Write("<option value="""">(delete)</option>")
                    For Each s As String In f.Suggestions
                        writer.Write("<option value=""" & HttpUtility.HtmlAttributeEncode(s) & """>" & HttpUtility.HtmlEncode(s) & "</option>")
                    Next
                    writer.Write("</select></td></tr>")
                Next
                writer.Write("</table>")
            End If
            writer.Write("<input type=""submit"" name=""RSDone"" value=""Done"" /> <input type=""button"" value=""Cancel"" onclick=""window.close();"" />")
        End Sub

        ''' <summary>A posted field, "" when missing.</summary>
        Private Function Posted(ByVal name As String) As String
            Return If(Page.Request.Form(name), "")
        End Function

    End Class

End Namespace
