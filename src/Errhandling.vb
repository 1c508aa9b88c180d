Option Explicit On

''' <summary>
''' Both routines read the global Err object, so call them inside an error handler before Err is
''' cleared.
''' </summary>
Module Errhandling

    ''' <summary>Display error message or ignore for specific errors</summary>
    Public Sub DispErr()

        Dim ErrNum As Long
        ErrNum = Err.Number
        ' When Err.Number is 0 nothing is shown.
        If Not Err.Number = 398 And Not Err.Number = 482 And Not Err.Number = 0 Then	    'Ignore Applications default printer not valid error and Printing aborted by user
            MsgBox("Note the error and request help" & vbCrLf & "Source : " & Err.Source _
             & vbCrLf & "Number : " & Err.Number _
             & vbCrLf & "Description : " & Err.Description, MsgBoxStyle.Exclamation, _
             "  Error Occured")
        End If

    End Sub

    Public Sub DispErr2()

        ' This error shows only its own text, without the help prompt or source.
        If Err.Number = 5 And Err.Description Like "Unauthorised for EmpRef *" Then
            MsgBox(Err.Description, MsgBoxStyle.Exclamation, _
             "   Error Occurred")
            Exit Sub
        End If

        If Not Err.Number = 398 And Not Err.Number = 482 And Not Err.Number = 0 Then	    'Ignore Applications default printer not valid error and Printing aborted by user
            MsgBox("Note the error and request help" & vbCrLf & "Source : " & Err.Source _
             & vbCrLf & "Number : " & Err.Number _
             & vbCrLf & "Description : " & Err.Description, MsgBoxStyle.Exclamation, _
             "  Error Occured")
        End If

    End Sub

End Module
