' Declares marker attributes for properties, fields and enums, a family of exception types, and a
' numbered line buffer that wraps text at 40 characters. Option Compare Text makes every string
' comparison here case-insensitive, including the empty-text check in AddLine and the type-name
' comparison in solvodexException. AddLine calls itself for each 40-character chunk, and ToString
' joins the stored lines in order. solvodexException passes its AdditionalTextToLog on when it
' wraps another exception of the same type.
Option Compare Text

Namespace xCore

''' <summary>
''' Marker attribute with no members, allowed once on a property or field and not inherited by
''' derived members.
''' </summary>
<System.AttributeUsage(System.AttributeTargets.Property Or System.AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public Class xNonSerialized
    Inherits System.Attribute
End Class

<System.AttributeUsage(System.AttributeTargets.Property Or System.AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public Class xEnumAsString
    Inherits System.Attribute
End Class

<System.AttributeUsage(System.AttributeTargets.Enum, Inherited:=False, AllowMultiple:=False)> _
Public Class xEnumValueIfNotFound
    Inherits System.Attribute
    ''' <summary>
    ''' Declared as Object, so nothing here checks that it is a member of the enum it decorates.
    ''' </summary>
    Public Value As Object
End Class

<System.AttributeUsage(System.AttributeTargets.Property Or System.AttributeTargets.Field, Inherited:=False, AllowMultiple:=False)> _
Public Class xEnumAsInt
    Inherits System.Attribute
End Class

Public Class Exception_Info
    Inherits Exception
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
End Class

Public Class xDuplicateKeyException
    Inherits Exception
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
End Class

Public Class solvodexDictionaryLines
    Inherits solvodexDictionary
    ''' <summary>
    ''' MyLocalization_Function stays Nothing until Localization is called, and AddLine skips
    ''' translation while it is Nothing.
    ''' </summary>
    Private MyLocalization_Language As xGateway.Receipt.EnumLanguage, MyLocalization_Function As Func(Of String, xGateway.Receipt.EnumLanguage, String)
    Public Sub Localization(ByVal Localization_Language As xGateway.Receipt.EnumLanguage, ByVal Localization_Function As Func(Of String, xGateway.Receipt.EnumLanguage, String))
        MyLocalization_Language = Localization_Language
        MyLocalization_Function = Localization_Function
    End Sub
    ''' <summary>
    ''' Empty text adds nothing, even when a label is given. The function translates both the text
    ''' and the label, including an empty label, before the label is put ahead of the trimmed text.
    ''' </summary>
    Public Sub AddLine(ByVal Text As String, Optional ByVal Label As String = "", Optional ByVal Center As Boolean = False)
        If Text = "" Then Exit Sub
        If MyLocalization_Function IsNot Nothing Then
            Text = MyLocalization_Function.Invoke(Text, MyLocalization_Language)
            Label = MyLocalization_Function.Invoke(Label, MyLocalization_Language)
        End If
        Text = Label & Text.Trim
        If Text.Length > 40 Then
            ' Each chunk re-enters AddLine without label or centering, so it is translated and
            ' trimmed again. For 95 characters, 95 / 40 = 2.375 rounds up to 3 chunks, starting at
            ' positions 1, 41 and 81.
            For LoopIndex As Integer = 0 To NzInt(NzDec_RoundUp(Text.Length / 40, 0, 0D), 0) - 1
                AddLine(Text.xMid(1 + (LoopIndex * 40), 40))
            Next
            Exit Sub
        End If
        ' Text of exactly 40 characters is not centered. A 30-character line gets (40 - 30) \ 2 =
        ' 5 leading spaces.
        If Center And Text.Length < 40 Then 'Center the Text
            Text = "".PadLeft((40 - Text.Length) \ 2) & Text
        End If
        ' The key is the count before the add, so lines are numbered from 0 in the order they
        ' arrive.
        Me.Add(Count.ToString, Text)
    End Sub
    Public Overrides Function ToString() As String
        ' Lines come out joined by CRLF, in the order the dictionary's Values returns them.
        Return Values.ToArray.ToJoin(vbCrLf)
    End Function
End Class

''' <summary>
''' Carries extra text for logging next to the message, and merges that text through nested
''' exceptions of the same type.
''' </summary>
Public Class solvodexException
    Inherits System.Exception
    Public AdditionalTextToLog As String
    Public Sub New(ByVal Message As String, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(Message)

        AdditionalTextToLog = setAdditionalTextToLog
    End Sub
    ''' <summary>
    ''' Reuses the inner exception's message, so a Nothing innerException fails at .Message before
    ''' any base constructor runs.
    ''' </summary>
    Public Sub New(ByVal innerException As Exception, Optional ByVal setAdditionalTextToLog As String = "")
        Me.New(innerException.Message, innerException, setAdditionalTextToLog)
    End Sub
    Public Sub New(ByVal Message As String, ByVal innerException As Exception, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(Message, innerException)

        ' The runtime type names must match exactly. A solvodexException that wraps a
        ' solvodexExceptionRowVersionInvalid keeps only its own text, so the DirectCast always
        ' sees the same type.
        If innerException.GetType.ToString = Me.GetType.ToString Then
            ' The new text comes first and the inner exception's AdditionalTextToLog after it, so
            ' the outermost wrapper's text leads the chain.
            AdditionalTextToLog = IIfNotNull("", setAdditionalTextToLog, " ") & DirectCast(innerException, solvodexException).AdditionalTextToLog
        Else
            AdditionalTextToLog = setAdditionalTextToLog
        End If
    End Sub
End Class
Public Class solvodexExceptionTypeNotSupported
    Inherits Exception
#Region "Constants"
    ''' <summary>
    ''' Used as the message by the parameterless constructor.
    ''' </summary>
    Public Const msgErrTypeNotSupported = "Type not supported."
#End Region
    Public Sub New()
        MyBase.New(msgErrTypeNotSupported)
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

'####################################################################################################################################################################
'############################################################### MissingRequiredValueException       ###############################################################
'####################################################################################################################################################################
Public Class MissingRequiredValueException
    Inherits Exception
    Public Sub New()
        MyBase.New("Missing Required Value")
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

'####################################################################################################################################################################
'############################################################### InvalidValueException               ###############################################################
'####################################################################################################################################################################
Public Class InvalidValueException
    Inherits Exception
    Public Sub New()
        MyBase.New("Invalid Value")
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

'####################################################################################################################################################################
'############################################################### ResponseException                    ###############################################################
'####################################################################################################################################################################
Public Class ResponseException
    Inherits Exception
    ''' <summary>
    ''' With no arguments, the message falls back to the default text of System.Exception.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class


Public Class solvodexExceptionNoSlack
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Uses only the message-based base constructor, so instances never carry an inner exception but
''' still carry AdditionalTextToLog.
''' </summary>
Public Class solvodexExceptionRowVersionInvalid
    Inherits solvodexException

    Public Sub New(ByVal message As String, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message, setAdditionalTextToLog)
    End Sub
End Class


End Namespace
