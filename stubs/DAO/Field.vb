' Stand-in for DAO (the Jet database engine's COM library): Field. A field used as a value
' (rs!Price & "", rs("X") = True, UCase(rs!Y), arithmetic, a Seek key) behaves as its Value, as
' DAO's default member does; also under late binding (IConvertible, operators).
Imports Microsoft.VisualBasic.CompilerServices

Namespace DAO
    Public Class Field
        Implements IConvertible

        Private ReadOnly rs As Recordset
        Private ReadOnly ordinal As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal ordinal As Integer)
            Me.rs = rs
            Me.ordinal = ordinal
        End Sub

        ''' <summary>The current record's value (DBNull for null); set between Edit/AddNew and Update.</summary>
        Public Property Value As Object
            Get
                Return rs.GetValue(ordinal)
            End Get
            Set(ByVal v As Object)
                rs.SetValue(ordinal, v)
            End Set
        End Property

        ''' <summary>
        ''' Name is read-only here; DAO lets a Field's Name be set only while the field is not yet
        ''' appended to a collection, and every field here belongs to a recordset.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return rs.Columns(ordinal).Name
            End Get
        End Property

        ''' <summary>DAO's type code (DataTypeEnum).</summary>
        Public ReadOnly Property Type As Integer
            Get
                Return rs.Columns(ordinal).Type
            End Get
        End Property

        ''' <summary>A text field's width; the byte size of other types.</summary>
        Public ReadOnly Property Size As Integer
            Get
                Return rs.Columns(ordinal).Size
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Conversions.ToString(Value)
        End Function

        ' --- the field as its value, for early and late binding ---

        Public Shared Operator &(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.ConcatenateObject(a.Value, Recordset.Unwrap(b))
        End Operator
        Public Shared Operator &(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.ConcatenateObject(Recordset.Unwrap(a), b.Value)
        End Operator
        Public Shared Operator &(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.ConcatenateObject(a.Value, b.Value)
        End Operator
        Public Shared Operator +(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.AddObject(a.Value, Recordset.Unwrap(b))
        End Operator
        Public Shared Operator +(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.AddObject(Recordset.Unwrap(a), b.Value)
        End Operator
        Public Shared Operator +(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.AddObject(a.Value, b.Value)
        End Operator
        Public Shared Operator -(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.SubtractObject(a.Value, Recordset.Unwrap(b))
        End Operator
        Public Shared Operator -(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.SubtractObject(Recordset.Unwrap(a), b.Value)
        End Operator
        Public Shared Operator -(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.SubtractObject(a.Value, b.Value)
        End Operator
        Public Shared Operator *(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.MultiplyObject(a.Value, Recordset.Unwrap(b))
        End Operator
        Public Shared Operator *(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.MultiplyObject(Recordset.Unwrap(a), b.Value)
        End Operator
        Public Shared Operator *(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.MultiplyObject(a.Value, b.Value)
        End Operator
        Public Shared Operator /(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.DivideObject(a.Value, Recordset.Unwrap(b))
        End Operator
        Public Shared Operator /(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.DivideObject(Recordset.Unwrap(a), b.Value)
        End Operator
        Public Shared Operator /(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.DivideObject(a.Value, b.Value)
        End Operator
        Public Shared Operator =(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectEqual(a.Value, Recordset.Unwrap(b), False)
        End Operator
        Public Shared Operator =(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectEqual(Recordset.Unwrap(a), b.Value, False)
        End Operator
        Public Shared Operator =(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator <>(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectNotEqual(a.Value, Recordset.Unwrap(b), False)
        End Operator
        Public Shared Operator <>(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectNotEqual(Recordset.Unwrap(a), b.Value, False)
        End Operator
        Public Shared Operator <>(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectNotEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator <(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectLess(a.Value, Recordset.Unwrap(b), False)
        End Operator
        Public Shared Operator <(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectLess(Recordset.Unwrap(a), b.Value, False)
        End Operator
        Public Shared Operator <(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectLess(a.Value, b.Value, False)
        End Operator
        Public Shared Operator >(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectGreater(a.Value, Recordset.Unwrap(b), False)
        End Operator
        Public Shared Operator >(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectGreater(Recordset.Unwrap(a), b.Value, False)
        End Operator
        Public Shared Operator >(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectGreater(a.Value, b.Value, False)
        End Operator
        Public Shared Operator <=(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectLessEqual(a.Value, Recordset.Unwrap(b), False)
        End Operator
        Public Shared Operator <=(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectLessEqual(Recordset.Unwrap(a), b.Value, False)
        End Operator
        Public Shared Operator <=(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectLessEqual(a.Value, b.Value, False)
        End Operator
        Public Shared Operator >=(ByVal a As Field, ByVal b As Object) As Object
            Return Operators.CompareObjectGreaterEqual(a.Value, Recordset.Unwrap(b), False)
        End Operator
        Public Shared Operator >=(ByVal a As Object, ByVal b As Field) As Object
            Return Operators.CompareObjectGreaterEqual(Recordset.Unwrap(a), b.Value, False)
        End Operator
        Public Shared Operator >=(ByVal a As Field, ByVal b As Field) As Object
            Return Operators.CompareObjectGreaterEqual(a.Value, b.Value, False)
        End Operator

        ' Late-bound UCase(rs!Y), LCase, Asc find their String overload through this conversion.
        Public Shared Widening Operator CType(ByVal a As Field) As String
            Return Conversions.ToString(a.Value)
        End Operator

        ' --- IConvertible: conversions of a field held as Object ---

        Private Function Conv() As IConvertible
            Dim v As Object = Value
            If TypeOf v Is IConvertible Then Return CType(v, IConvertible)
            Throw New InvalidCastException("Conversion from type '" & v.GetType().Name & "' is not valid.")
        End Function

        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Conv().GetTypeCode()
        End Function
        Public Function ToBoolean(ByVal provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Conversions.ToBoolean(Value)
        End Function
        Public Function ToChar(ByVal provider As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Conversions.ToChar(Value)
        End Function
        Public Function ToSByte(ByVal provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Conversions.ToSByte(Value)
        End Function
        Public Function ToByte(ByVal provider As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Conversions.ToByte(Value)
        End Function
        Public Function ToInt16(ByVal provider As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Conversions.ToShort(Value)
        End Function
        Public Function ToUInt16(ByVal provider As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Conversions.ToUShort(Value)
        End Function
        Public Function ToInt32(ByVal provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Conversions.ToInteger(Value)
        End Function
        Public Function ToUInt32(ByVal provider As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Conversions.ToUInteger(Value)
        End Function
        Public Function ToInt64(ByVal provider As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Conversions.ToLong(Value)
        End Function
        Public Function ToUInt64(ByVal provider As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Conversions.ToULong(Value)
        End Function
        Public Function ToSingle(ByVal provider As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Conversions.ToSingle(Value)
        End Function
        Public Function ToDouble(ByVal provider As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Conversions.ToDouble(Value)
        End Function
        Public Function ToDecimal(ByVal provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Conversions.ToDecimal(Value)
        End Function
        Public Function ToDateTime(ByVal provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Conversions.ToDate(Value)
        End Function
        Public Function ToString1(ByVal provider As IFormatProvider) As String Implements IConvertible.ToString
            Return Conversions.ToString(Value)
        End Function
        Public Function ToType(ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object Implements IConvertible.ToType
            Return Conv().ToType(conversionType, provider)
        End Function
    End Class
End Namespace
