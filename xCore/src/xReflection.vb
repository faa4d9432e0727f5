' Reads and writes a field or property of an object by name through reflection. Incoming values
' are converted to the member's type first. Conversion uses solvodexCore helpers with fallbacks
' for common value types and Convert.ChangeType for everything else. A name that matches no field
' or property is ignored by SetValue and yields Nothing from GetValue.
Namespace xCore
Public Module xReflection
    ''' <summary>
    ''' GetMember can return several members of one name; each field or property among them is
    ''' converted and set, and other member kinds are skipped.
    ''' </summary>
    Public Sub SetValue(Obj As Object, Name As String, Value As Object)
        For Each mbr As Reflection.MemberInfo In Obj.GetType().GetMember(Name)
            If mbr.MemberType = Reflection.MemberTypes.Field Then
                Dim FI = Obj.GetType().GetField(Name)
                Dim x = ConvertValue(FI.FieldType, Value)
                FI.SetValue(Obj, x)
            ElseIf mbr.MemberType = Reflection.MemberTypes.Property Then
                Dim PI = Obj.GetType().GetProperty(Name)
                Dim x = ConvertValue(PI.PropertyType, Value)
                PI.SetValue(Obj, x, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns on the first field or property found with that name.
    ''' </summary>
    Public Function GetValue(Obj As Object, Name As String) As Object
        For Each mbr As Reflection.MemberInfo In Obj.GetType().GetMember(Name)
            If mbr.MemberType = Reflection.MemberTypes.Field Then
                Return Obj.GetType().GetField(Name).GetValue(Obj)
            ElseIf mbr.MemberType = Reflection.MemberTypes.Property Then
                Return Obj.GetType().GetProperty(Name).GetValue(Obj, Nothing)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Boolean, Integer, Short, Decimal, Long and DateTime go to solvodexCore helpers with
    ''' fallbacks of False, 0 or DateTime.MinValue.
    ''' </summary>
    Public Function ConvertValue(MyType As Type, Value As Object) As Object
        Select Case MyType
            Case GetType(Boolean)
                Return solvodexCore.NzBool(Value, False)
            Case GetType(Integer)
                Return solvodexCore.NzInt(Value, 0)
            Case GetType(Short)
                Return solvodexCore.NzShort(Value, 0)
            Case GetType(Decimal)
                Return solvodexCore.NzDec(Value, 0D)
            Case GetType(Long)
                Return solvodexCore.NzLng(Value, 0L)
            Case GetType(DateTime)
                Return solvodexCore.NzDate(Value, DateTime.MinValue)
            Case Else
                ' Any other type uses Convert.ChangeType, which throws when the value can't be
                ' converted.
                Return Convert.ChangeType(Value, MyType)
        End Select
    End Function
End Module
End Namespace
