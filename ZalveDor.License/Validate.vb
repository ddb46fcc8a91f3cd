Imports System.Text.RegularExpressions
''' <summary>
''' Syntax checks for user-entered fields. Each failure is raised as a GeneralException of type
''' Information, with the message text taken from the resource file.
''' </summary>
Public Class Validate


    Private Sub CheckEmail(ByVal mvarTextTo As String)
        '***********************************************************************************
        'Objetivo: Do the check for the email syntax
        '***********************************************************************************
        Dim i As Integer, j As Integer
        Const mcValidCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789@_.-"

        ' Every character must appear in the allowed set. The inner loop leaves j one past the end
        ' only when no match was found, and the check below relies on that.
        For i = 1 To Len(mvarTextTo)
            For j = 1 To Len(mcValidCharacters)
                If Mid(mcValidCharacters, j, 1) = Mid(mvarTextTo, i, 1) Then Exit For
            Next j
            'If we reached the end without finding a match, it's an invalid character
            If j > Len(mcValidCharacters) Then Throw New GeneralException(2009, Common.ParseErrorText(2009, mvarTextTo), GeneralException.GeneralExceptionTypeEnum.Information)
        Next i
    End Sub
    Private Sub CheckTextSize(ByVal mvarTextTo As String, _
                                ByVal mvarTextMax As Integer, _
                                ByVal mvarTextMin As Integer)
        '***********************************************************************************
        'Objetivo: Do the length check for the string.
        '***********************************************************************************
        Dim mvarComputed As Long
        ' Length is measured after trimming, so surrounding spaces don't count. A minimum of 0
        ' disables the lower bound.
        mvarComputed = Len(Trim(mvarTextTo))
        If mvarComputed <= mvarTextMax Then
            'Make sure it meets minimum length if one was specified
            If mvarComputed < mvarTextMin Then Throw New GeneralException(2004, Common.ParseErrorText(2004, CStr(mvarTextMin)), GeneralException.GeneralExceptionTypeEnum.Information)
        Else
            Throw New GeneralException(2005, Common.ParseErrorText(2005, CStr(mvarTextMax)), GeneralException.GeneralExceptionTypeEnum.Information)
        End If
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only input passes. The checks run in the order size, characters,
    ''' structure, so the first one that fails decides the error number.
    ''' </summary>
    Public Sub ValidateEmail(ByVal mvarTextTo As String)
        '***********************************************************************************
        'Entry: Email address.
        'Objetivo: Do the various checks for the email field.
        'Return: nothing, throws appropriate errors if it doesn't pass.
        '***********************************************************************************
        Dim arrItem() As String
        Dim opcionbase As String


        If Len(Trim(mvarTextTo)) = 0 Then

            'we allow blank fields
        Else
            'Make sure field size is ok
            Call CheckTextSize(mvarTextTo, 128, 4)

            ' This runs on the untrimmed text, so leading or trailing spaces fail here with 2009
            ' even though the size check ignored them.
            Call CheckEmail(mvarTextTo)

            arrItem = Split(mvarTextTo, "@")
            If UBound(arrItem) = 1 Then
                opcionbase = arrItem(1)
                arrItem = Split(opcionbase, ".")
                If UBound(arrItem) < 1 Then
                    Throw New GeneralException(2009, Common.ParseErrorText(2009, mvarTextTo), GeneralException.GeneralExceptionTypeEnum.Information)
                End If
            Else
                Throw New GeneralException(2009, Common.ParseErrorText(2009, mvarTextTo), GeneralException.GeneralExceptionTypeEnum.Information)
            End If
        End If
    End Sub

End Class
