' Describes a numbering counter that a layout refers to by name and that advances by Skip once
' every Repeat calls to Countup. An instance with no name is given a generated "NUMn" name the
' first time Name is read, from a counter shared by all instances. clsLayoutNumberingConverter
' shows the settings as a one-line summary in a property grid.
Imports System.ComponentModel
Namespace Luna
''' <summary>
''' ナンバリングオブジェクト
''' </summary>
<Serializable(), TypeConverter(GetType(clsLayoutNumberingConverter))> _
Public Class clsLayoutNumbering
    ''' <summary>
    ''' ナンバリング種別
    ''' </summary>
    ''' <remarks></remarks>
    <TypeConverter(GetType(EnumDisplayNameConverter))> _
    Public Enum enNumberingType
        ''' <summary>ナンバリング無し</summary>
        <EnumDisplayName("なし")> No = 0
        ''' <summary>10進数</summary>
        <EnumDisplayName("１０進数")> NumDec = 10
    End Enum

    ''' <summary>
    ''' This is shared across all instances for the life of the process and is never reset here, so
    ''' the first unnamed instance read gets NUM1 and the next gets NUM2.
    ''' </summary>
    Private Shared mindex As Integer = 1            'ナンバリングインデックス(NUM1,NUM2....)

    ''' <summary>
    ''' コンストラクター
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' コンストラクター
    ''' </summary>
    ''' <param name="nm">ナンバリング参照名</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal nm As String)
        ' Naming at construction stops the getter from using up a generated NUM index.
        mname = nm
    End Sub

    ''' <summary>
    ''' ナンバリング参照名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Description("ナンバリングカウンタ参照用の名称"), PropertyDisplayName("ナンバリング名"), Category("ナンバリング")> _
    Public Property Name() As String
        Get
            ' Reading the name is not free of side effects: an empty or all-space name is replaced
            ' and stored, and the shared index advances, so later reads return the same generated
            ' name.
            If mname.Trim.Length = 0 Then
                mname = String.Format("NUM{0}", mindex)
                mindex += 1
            End If
            Return mname
        End Get
        Set(ByVal Value As String)
            mname = Value
        End Set
    End Property
    ''' <summary>ナンバリング参照名</summary>
    Private mname As String = ""

    ''' <summary>真なら一度使用したナンバーは保持する</summary>
    Private msave As Boolean = False
    ''' <summary>
    ''' ナンバリング種別
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PropertyDisplayName("種別"), Description("ナンバリング方法"), Category("ナンバリング")> _
    Public Property Type() As enNumberingType
        Get
            Return mtype
        End Get
        Set(ByVal Value As enNumberingType)
            mtype = Value
        End Set
    End Property
    ''' <summary>ナンバリング種別</summary>
    Private mtype As enNumberingType = enNumberingType.NumDec

    ''' <summary>
    ''' 初期値
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("ナンバリング"), Description("ナンバリング開始値"), PropertyDisplayName("初期値")> _
    Public Property Initial() As Long
        Get
            Return minitial
        End Get
        Set(ByVal Value As Long)
            minitial = Value
        End Set
    End Property
    ''' <summary>初期値</summary>
    Private minitial As Long = 0

    ''' <summary>
    ''' カウントアップ値
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("ナンバリング"), Description("ナンバリング加算値"), PropertyDisplayName("加算値")> _
    Public Property Skip() As Long
        Get
            Return mskip
        End Get
        Set(ByVal Value As Long)
            mskip = Value
        End Set
    End Property
    ''' <summary>カウントアップ値</summary>
    Private mskip As Long = 1

    ''' <summary>
    ''' 繰り返し数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category("ナンバリング"), Description("ナンバリング反復値"), PropertyDisplayName("反復値")> _
    Public Property Repeat() As Long
        Get
            Return mrepeat
        End Get
        Set(ByVal Value As Long)
            ' Zero and negative values are ignored, so mrepeat never drops below 1.
            If Value > 0 Then
                mrepeat = Value
            End If
        End Set
    End Property
    ''' <summary>繰り返し数</summary>
    Private mrepeat As Long = 1

    ''' <summary>繰り返し数カウンタ</summary>
    Private mrepeat_count As Long = 0

    ''' <summary>ナンバリング現在番号値</summary>
    Private mvalue As Long = 0
    <Browsable(False)> _
    Public Property Value() As Long
        Get
            Return mvalue
        End Get
        Set(ByVal Value As Long)
            mvalue = Value
        End Set
    End Property

    ''' <summary>
    ''' カウントアップ
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Countup() As Boolean
        Countup = False
        Select Case mtype
            Case enNumberingType.NumDec

                ' With Repeat greater than 1, the value advances only on every Repeat-th call. For
                ' example, with Repeat 3, Skip 1 and Value 0, calls 1 and 2 return False and keep
                ' 0, and call 3 sets Value to 1 and returns True. The >= test means that lowering
                ' Repeat mid-cycle still fires on the next call.
                If mrepeat > 1 Then
                    mrepeat_count += 1
                    If mrepeat_count >= mrepeat Then
                        mrepeat_count = 0
                        mvalue += mskip
                        Countup = True
                    End If
                Else
                    ' With Repeat 1, every call adds Skip. Countup never reads Initial, and type
                    ' No leaves Value unchanged and returns False.
                    mvalue += mskip
                    Countup = True
                End If
            Case Else
        End Select
    End Function

End Class

''' <summary>
''' clsLayoutNumberingプロパティコンバータクラス
''' </summary>
''' <remarks></remarks>
Public Class clsLayoutNumberingConverter
    Inherits PropertyDisplayConverter

    Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                      ByVal destinationType As System.Type) As Boolean
        ' Conversion is also declared possible to clsLayoutNumbering itself; other destinations go
        ' to the base converter.
        If destinationType Is GetType(clsLayoutNumbering) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
    ''' <summary>
    ''' clsLayoutNumberingオブジェクトのStringType変換(VBAのオブジェクトのToStringメソッド的に)
    ''' </summary>
    ''' <param name="context"></param>
    ''' <param name="culture"></param>
    ''' <param name="value"></param>
    ''' <param name="destinationType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                              ByVal culture As System.Globalization.CultureInfo, _
                              ByVal value As Object, _
                              ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(System.String) AndAlso TypeOf value Is clsLayoutNumbering Then
            Dim numbering As clsLayoutNumbering = DirectCast(value, clsLayoutNumbering)
            Dim rtn As String = ""
            Dim type_name As String = EnumDisplayNameAttribute.GetDisplayName(GetType(clsLayoutNumbering.enNumberingType), numbering.Type)
            ' Reading numbering.Name here may generate and store a NUM name on an unnamed instance,
            ' so just showing the object in an editor assigns its name.
            If numbering.Type <> clsLayoutNumbering.enNumberingType.No Then
                ' An active counter renders as "name=(type,initial,skip,repeat)", for example
                ' "NUM1=(１０進数,0,1,1)"; type No renders only "name=(なし)".
                rtn = String.Format("{0}=({1},{2},{3},{4})", _
                            numbering.Name, type_name, numbering.Initial, numbering.Skip, numbering.Repeat)
            Else
                rtn = String.Format("{0}=({1})", numbering.Name, type_name)
            End If
            Return rtn
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
End Class
End Namespace
