' Loads a tab-delimited language table, embedded as a resource in the running assembly, into a
' module-level string array indexed by numeric text ID, and serves lookups from that array.
' LoadLanguage must run before LG returns any text. The header row picks the column whose name
' matches the requested language, ignoring case. Each later row stores that column's text at the
' index given by its first field.
Imports System.Reflection
Imports System.Runtime.InteropServices

<ComVisible(False)>
Module modLanguage

    ''' <summary>
    ''' Index is the numeric ID from the first column of each data row. The array grows through
    ''' ReDim Preserve when an ID exceeds its bound.
    ''' </summary>
    Dim Lang(500) As String

    Public Function LoadLanguage(Language As String) As Boolean

        On Error GoTo L0

        Dim RecordIndex As Integer
        Dim RecordName As String
        Dim FieldValues() As String
        Dim FieldCount As Integer
        Dim LineNumber As Integer
        Dim FieldIndex As Integer
        Dim LanguageCol As Integer

        Dim myAssembly As Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        Dim objReader As New System.IO.StreamReader(myAssembly.GetManifestResourceStream("ralteRel.selnemex_addin_lng.csv"))
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(objReader)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)

            ' Column 2 is used when no header name matches the language.
            RecordIndex = 2 'Default

            Do While Not MyReader.EndOfData
                LineNumber += 1

                FieldValues = MyReader.ReadFields()

                If LineNumber = 1 Then

                    FieldCount = FieldValues.Length
                    For FieldIndex = 0 To FieldCount - 1
                        RecordName = FieldValues(FieldIndex)

                        If UCase$(RecordName) = UCase$(Language) Then
                            RecordIndex = FieldIndex
                            Exit For

                        End If
                    Next

                Else

                    LanguageCol = Val(FieldValues(0))
                    ' For example, ID 505 against bound 500 grows the array to 515, leaving spare
                    ' room for nearby IDs.
                    If UBound(Lang) < LanguageCol Then ReDim Preserve Lang(LanguageCol + 10)
                    ' A first field that is non-numeric or zero gives 0, so that row is skipped
                    ' and index 0 is never filled.
                    If LanguageCol > 0 Then Lang(LanguageCol) = FieldValues(RecordIndex)
                End If
            Loop

        End Using

        Return True

L0:
        Dim ErrResponse As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        ' Resume re-runs the failing statement, so Retry repeats for as long as the error
        ' persists.
        If ErrResponse = System.Windows.Forms.DialogResult.Retry Then Resume
        Return False

    End Function

    Public Function LG(ByVal LangID As Integer, Optional ByVal Search1 As String = "", Optional ByVal Replace1 As String = "", Optional ByVal Search2 As String = "", Optional ByVal Replace2 As String = "", Optional ByVal Search3 As String = "", Optional ByVal Replace3 As String = "") As String

        ' IDs above the array bound give an empty string rather than an exception.
        If LangID > UBound(Lang) Then Return ""

        Dim Result As String = Lang(LangID)
        ' Substitutions run in order, so a later search can match text inserted by an earlier
        ' replacement.
        If Search1 <> "" Then Result = Replace(Result, Search1, Replace1)
        If Search2 <> "" Then Result = Replace(Result, Search2, Replace2)
        If Search3 <> "" Then Result = Replace(Result, Search3, Replace3)
        ' These markers are converted after the caller's substitutions, so markers inside
        ' replacement values are converted too.
        Result = Replace(Result, "/c", vbCrLf)
        Result = Replace(Result, "\n", vbCrLf)
        Result = Replace(Result, "\t", vbTab)
        Return Result
    End Function

End Module
