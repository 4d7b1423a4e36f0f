' Reads a binary label layout file, together with the block files it refers to, into fixed-size
' field, data and map tables, then rebuilds it as a Luna label and saves it. LabelToLuna and
' BlockToLuna are the entry points: they set CurrentPath and dst_path from the two file names,
' then call LabelLoad or BlockLoad. LabelLoad expands each block field through BlockLoad and sets
' mPrtDef from the stored printer name. The per-type field_*_to_luna converters read mPrtDef, so
' it must be set before field_to_luna runs. Positions and sizes in the old records are integers
' scaled by ten and are divided by 10 on the way into Luna.
Option Strict Off
Option Explicit On
Imports Luna
Imports System.IO
Imports System.Drawing

Namespace Luna.Wings
Public Class clsWingsLabel
	Public Structure T_IMAGE_GROUP
		Dim ImageVersion As String
		Dim ImageCount As Short
		Dim ImageRecord() As T_IMAGE_RECORD
	End Structure
	Public Structure T_IMAGE_RECORD
		Dim ImgName As String
		Dim ImgPath As String
	End Structure
	''' <summary>
	''' Printer definition that the character, barcode and line converters use for font and bar
	''' lookups and for PrtDotToMm2. LabelLoad replaces it from info.Printer, and BlockToLuna
	''' replaces it with a fixed definition.
	''' </summary>
	Private mPrtDef As clsPrinterCmmDef
	''' <summary>
	''' Header words checked at the start of label and block files. The loaders reject a file whose
	''' first word differs from the magic value or whose second word is greater than the version
	''' value.
	''' </summary>
	Private Const LABEL_FILE_MAGIC As Short = 19024
	Private Const LABEL_FILE_VERSION As Short = 256
	Private Const BLOCK_FILE_MAGIC As Short = 22337
	Private Const BLOCK_FILE_VERSION As Short = 256

	''' <summary>
	''' Label header record, filled by a single FileGet in LabelLoad.
	''' </summary>
	Friend info As T_LABEL_INFO
	''' <summary>
	''' One past the highest used index in field, not the number of filled slots. Indexes in between
	''' stay as initialized empty records with TypeId 0.
	''' </summary>
	Friend fcount As Short
	Friend field() As T_LABEL_FIELD
	''' <summary>
	''' Highest DataNo loaded. fdata(DataNo - 1) holds each record, so gaps can exist below dcount.
	''' </summary>
	Friend dcount As Short
	Friend fdata() As T_LABEL_DATA
	''' <summary>
	''' Number of map records kept. They are stored in file order starting at index 0.
	''' </summary>
	Friend mcount As Short
	Friend fmap() As T_LABEL_MAP
	''' <summary>
	''' Base directory for relative block paths in path_expand, and the first root searched for
	''' images and blocks. Set through CurrentPath.
	''' </summary>
	Private DataPath As String
	Private PicPath As String
	Private PathExtSearch As Boolean = True
	Private BmpExtReplace As Boolean = True
	''' <summary>
	''' Selects the post-load conversion run by LabelConvert. The initial value 0 turns conversion
	''' off completely.
	''' </summary>
	Private DataConvertOptionNo As Integer = 0
	''' <summary>
	''' Table capacities. ReDim to these values gives each array MAX + 1 elements (0..MAX). Loaded
	''' fields use 0..255, and block expansion stops before index 256.
	''' </summary>
	Private Const OPTION_MAX_FIELD As Short = 256
	Private Const OPTION_MAX_DATA As Short = 128
	Private Const OPTION_MAX_MAP As Short = 256
	Private Const FLD_QR_LEVEL_L As Char = "L"c
	Private Const FLD_QR_LEVEL_M As Char = "M"c
	Private Const FLD_QR_LEVEL_Q As Char = "Q"c
	Private Const FLD_QR_LEVEL_H As Char = "H"c
	Private Const FLD_CD_NULL As Short = 0
	Private Const FLD_CD_JAN As Short = 1
	Private Const FLD_CD_ITF As Short = 2
	Private Const FLD_CD_C39 As Short = 3
	Private Const FLD_CD_M10W3 As Short = 4
	Private Const FLD_CD_M10W2S As Short = 5
	Private Const FLD_CD_C128 As Short = 6
	''' <summary>
	''' Allocates every table and initializes every record in it, so each fixed-length array member
	''' exists before FileGet or indexing touches it.
	''' </summary>
	Public Sub New(Optional ByVal prdef As clsPrinterCmmDef = Nothing)
		mPrtDef = prdef
		info.Initialize()
		fcount = 0
		dcount = 0
		mcount = 0
		ReDim field(OPTION_MAX_FIELD)
		ReDim fdata(OPTION_MAX_DATA)
		ReDim fmap(OPTION_MAX_MAP)
		For i As Integer = 0 To UBound(field)
			field(i).Initialize()
		Next
		For i As Integer = 0 To UBound(fdata)
			fdata(i).Initialize()
		Next
		For i As Integer = 0 To UBound(fmap)
			fmap(i).Initialize()
		Next
	End Sub
	''' <summary>
	''' Setting the property updates both DataPath and PicPath to the same directory.
	''' </summary>
	Public Property CurrentPath() As String
		Get
			Return DataPath
		End Get
		Set(ByVal Value As String)
			DataPath = Value
			PicPath = Value
		End Set
	End Property
	''' <summary>
	''' Returns fcount, which is the highest used slot, including slots that hold block children. It
	''' is not a count of valid fields.
	''' </summary>
	Public Function FieldCount() As Integer
		Return fcount
	End Function

#Region "ラベル形式ファイル読込み処理"
	''' <summary>
	''' Header record read in one piece by FileGet. The order and types of its members define the
	''' bytes read from the file, so reordering or retyping a member changes the layout it expects.
	''' </summary>
	Public Structure T_LABEL_INFO
		Dim Version As Short
		Dim Printer As String
		Dim PrinterId As Short
		Dim Width As Short
		Dim Height As Short
		Dim Gap As Short
		Dim Peel As Short
		Dim Pad1 As Short
		Dim CutAdjust As Short
		Dim CutCount As Short
		Dim CutFeed As Short
		Dim XstampAdjust As Short
		<VBFixedArray(3)> Dim HedAdjust() As Short
		<VBFixedArray(3)> Dim XposAdjust() As Short
		Dim OffsetX As Short
		Dim OffsetY As Short
		<VBFixedArray(1)> Dim Direction() As Byte
		Dim PrtZoom As Short
		Dim UseFace As enInfoPrtFace
		Dim UseColor As enInfoPrtColor
		Dim PrtSpeed As Short
		Dim PrtSenser As Short
		Dim PrtStrobe As Short
		Dim PrtLatch As Short
		Dim TagType As Short
		Dim TagEject As Short
		Dim PrtFlag As enInfoPrtFlag
		<VBFixedArray(3)> Dim HedEnergy() As Byte
		<VBFixedArray(3)> Dim HedHistry() As Byte
		Dim HedTestCnt As Short
		<VBFixedArray(2)> Dim MarkPos() As Short
		Dim StopMode As Byte
		Dim SepareteWhite As Byte
		Dim HeadUpDown As Byte
		Dim PadOpt1 As Byte
		<VBFixedArray(3)> Dim PadOpt() As Short
		Dim SelectorId As Short
		Dim PrintCount As Short
		Dim Pad2 As Short
		<VBFixedArray(3)> Dim BgColor() As Integer
		<VBFixedArray(3)> Dim FgColor() As Integer
		Dim JobStyle As Short
		<VBFixedArray(3)> Dim JobDef() As String
		<VBFixedArray(8)> Dim PadN1() As Short
		Dim HedConfig As Short
		Dim CheckPercent As Short
		Dim TaxRound As Short
		Dim OsVer As Short
		Dim PrtWidth As Short
		Dim PrtHeight As Short
		Dim DispFace As Short
		Dim DispZoom As Short
		Dim DispOrgX As Short
		Dim DispOrgY As Short
		Dim Remark As String
		<VBFixedArray(7)> Dim Macro() As String
		<VBFixedArray(15)> Dim PadN2() As Short
		<VBFixedArray(15)> Dim PadS1() As String

		''' <summary>
		''' The ReDim bounds match the VBFixedArray attributes, so HedAdjust and the other
		''' four-element arrays have indexes 0..3. LabelToLuna relies on this when it walks four
		''' heads.
		''' </summary>
		Friend Sub Initialize() ' Redim any fixed length arrays
			ReDim HedAdjust(3), XposAdjust(3), Direction(1), HedEnergy(3), HedHistry(3), MarkPos(2), PadOpt(3), BgColor(3), FgColor(3), JobDef(3), PadN1(8), Macro(7), PadN2(15), PadS1(15)
		End Sub
	End Structure
	' Label Info
	Enum enInfoPrtFace As Short
		INFO_PRT_FACE1 = 0
		INFO_PRT_FACE2 = 1
	End Enum
	Enum enInfoPrtColor As Short
		INFO_PRT_COLOR1 = 0
		INFO_PRT_COLOR2 = 1
	End Enum
	Enum enInfoPrtFlag As Short
		INFO_PRT_REMPAUSE = &H1
		INFO_PRT_DATASAVE = &H100
	End Enum
#Region "フィールドデータ構造"
	''' <summary>
	''' One layout field as stored in label and block files. PosX, PosY and Angle are the placed
	''' values. RawPosX, RawPosY and RawAngle keep the block-relative values that BlockLoad saves
	''' before rotating. SubType1..6 and SubStr1..3 carry type-specific settings that the
	''' field_*_to_luna converters read.
	''' </summary>
	Public Structure T_LABEL_FIELD
		Dim Version As Short
		Dim FieldNo As Short
		Dim BlockNo As Short
		<VBFixedArray(3)> Dim SubNo() As Short
		Dim FieldFlag As enFieldFlag
		Dim TypeId As enFieldTypeId
		<VBFixedArray(4)> Dim PadN1() As Short
		Dim RawAngle As Short
		Dim RawPosX As Short
		Dim RawPosY As Short
		Dim PosX As Short
		Dim PosY As Short
		Dim SizeW As Short
		Dim SizeH As Short
		Dim SpaceW As Short
		Dim SpaceH As Short
		Dim Angle As Short
		Dim Direction As Short
		Dim FgColor As Integer
		Dim Attr As Integer
		Dim PrtFace As enFieldFace
		Dim PrtColor As enFieldColor
		Dim Digit As Short
		<VBFixedArray(7)> Dim PadN2() As Short
		Dim SubType1 As Short
		Dim SubType2 As Short
		Dim SubType3 As Short
		Dim SubType4 As Short
		Dim SubType5 As Short
		Dim SubType6 As Short
		<VBFixedArray(1)> Dim SubType() As Short
		Dim SubStr1 As String
		Dim SubStr2 As String
		Dim SubStr3 As String
		<VBFixedArray(4)> Dim SubStr() As String
		<VBFixedArray(4)> Dim PadS1() As String
		Dim Area1 As apRECT
		Dim Area2 As apRECT
		<VBFixedArray(7)> Dim PadN3() As Short
		Dim FieldName As String
		Dim FieldString As String
		Dim FieldMacro As String
		<VBFixedArray(7)> Dim PadS2() As String

		Friend Sub Initialize() ' Redim any fixed length arrays
			ReDim SubNo(3), PadN1(4), PadN2(7), SubType(1), SubStr(4), PadS1(4), PadN3(7), PadS2(7)
		End Sub
	End Structure
	' Field Info
	Enum enFieldTypeId As Short
		FLD_TYPE_NULL = 0
		FLD_TYPE_CHAR = 1
		FLD_TYPE_BAR = 2
		FLD_TYPE_LINE = 3
		FLD_TYPE_PIC = 4
		FLD_TYPE_CIRCLE = 5
		FLD_TYPE_BLOCK = 6
		FLD_TYPE_TTF = 7
		FLD_TYPE_PDF = 8
		FLD_TYPE_QR = 9
		FLD_TYPE_IMG = 10
		FLD_TYPE_REVERSE = 50
		FLD_TYPE_COPY = 51
	End Enum
	''' <summary>
	''' Bit flags in FieldFlag. field_to_luna turns NOEDIT or NOSELECT into LockFlag, and NOINPUT
	''' into Input = False.
	''' </summary>
	Enum enFieldFlag As Short
		FLD_FLAG_SELECT = &H1
		FLD_FLAG_DISPUPD = &H2
		FLD_FLAG_NOEDIT = &H100
		FLD_FLAG_NOINPUT = &H200
		FLD_FLAG_NOSELECT = &H400
	End Enum
	''' <summary>
	''' Chooses the print head in field_to_luna. Values 0..3 map to heads. Any other value,
	''' including NULL (-1), makes the field gray and non-printing.
	''' </summary>
	Enum enFieldColor As Short
		FLD_COLOR_0 = 0
		FLD_COLOR_1 = 1
		FLD_COLOR_2 = 2
		FLD_COLOR_3 = 3
		FLD_COLOR_NULL = -1
	End Enum
	Enum enFieldFace As Short
		FLD_FACE_0 = 0
		FLD_FACE_1 = 1
	End Enum
	''' <summary>
	''' Bit flags that the text converters test in SubType3. They test the literals 1, 2, 4, 256,
	''' 512 and 4096, which equal RIGHT, CENTER, LEFT, YEN, COM and PCT. FORMAT is the Short sign
	''' bit (&amp;H8000S).
	''' </summary>
	Enum enFieldEdit As Short
		FLD_EDIT_NORMAL = &H0
		FLD_EDIT_RIGHT = &H1
		FLD_EDIT_CENTER = &H2
		FLD_EDIT_LEFT = &H4
		FLD_EDIT_WRAP = &H8
		FLD_EDIT_TOTAL = &H10
		FLD_EDIT_TAX = &H20
		FLD_EDIT_YEN = &H100
		FLD_EDIT_COM = &H200
		FLD_EDIT_ZERO = &H400
		FLD_EDIT_PAD0 = &H800
		FLD_EDIT_PCT = &H1000
		FLD_EDIT_FORMAT = &H8000S
	End Enum
	''' <summary>
	''' Bits of T_LABEL_FIELD.Attr. The four text-style bits sit at the top of the Integer, so TBOLD
	''' is a negative value.
	''' </summary>
	Enum enFieldAttribute
		FLD_ATR_DBCS = &H1
		FLD_ATR_TBOLD = &H80000000
		FLD_ATR_TITALIC = &H40000000
		FLD_ATR_TULINE = &H20000000
		FLD_ATR_THLINE = &H10000000
		FLD_ATR_TDISPTTF = &H1000000
	End Enum
	Enum enFieldLinestyle As Short
		FLD_LINE_SOLID = 1
		FLD_LINE_DASH = 2
		FLD_LINE_FILL = 3
	End Enum
	''' <summary>
	''' field_bar_to_luna tests Attr with the literals 2 and 4, which equal BHUMAN and BHIGE.
	''' </summary>
	Enum enFieldBarcode
		FLD_ATR_BCHKDIGIT = &H1
		FLD_ATR_BHUMAN = &H2
		FLD_ATR_BHIGE = &H4
	End Enum
	Enum enFieldPDF
		FLD_ATR_PCOLMN = &H1
		FLD_ATR_PSTOP = &H2
	End Enum
#End Region
#Region "データ変換情報構造"
	''' <summary>
	''' Data record that LabelLoad stores at index DataNo - 1. The Luna conversion reads only its
	''' count, through LabelConvert.
	''' </summary>
	Public Structure T_LABEL_DATA
		Dim Version As Short
		Dim DataNo As Short
		Dim DataType As Short
		<VBFixedArray(7)> Dim Pad1() As Short
		Dim DataAtr As Short
		Dim DataDigit As Short
		Dim DataIme As Short
		<VBFixedArray(7)> Dim Pad2() As Short
		Dim DataNumType As Short
		Dim DataNumPos As Short
		Dim DataNumDig As Short
		Dim DataNumSkip As Short
		Dim DataNumRept As Short
		Dim DataNumFlag As Short
		Dim DataNumWork As Integer
		Dim DataTblType As Short
		Dim DataTblName As String
		Dim DataTblMask As String
		<VBFixedArray(6)> Dim Pad3() As Short
		Dim DataName As String
		Dim DataKey As String
		Dim DataString As String
		Dim DataFormat As String
		<VBFixedArray(7)> Dim PadStr() As String
		Friend Sub Initialize() ' Redim any fixed length arrays
			ReDim Pad1(7), Pad2(7), Pad3(6), PadStr(7)
		End Sub
	End Structure
	' Data Info
	Private Const FLD_DTYP_NULL As Short = 0
	Private Const FLD_DTYP_TEXT As Short = 1
	Private Const FLD_DTYP_KNJ As Short = 2
	Private Const FLD_DTYP_JAN As Short = 3
	Private Const FLD_DTYP_ITF As Short = 4
	Private Const FLD_DTYP_C39 As Short = 5
	Private Const FLD_DTYP_M10W3 As Short = 6
	Private Const FLD_DTYP_UPC As Short = 7
	Private Const FLD_DTYP_C128 As Short = 8
	Private Const FLD_DTYP_ETC As Short = 10
	Private Const FLD_DTYP_USER1 As Short = 20
	Private Const FLD_DTYP_M10W2S As Short = 21
	Private Const FLD_DTYP_TBLKEY As Short = 30
	Private Const FLD_DTYP_TBLSTR As Short = 31
	Private Const FLD_DTYP_TOD As Short = 40
	Private Const FLD_DTYP_LIMIT As Short = 41
	Private Const FLD_DTYP_LEFT As Short = 50
	Private Const FLD_DTYP_RIGHT As Short = 51
	Private Const FLD_DTYP_ZERO As Short = 52
	Private Const FLD_DTYP_CLEAR As Short = 53
	Private Const FLD_DTYP_FIELD As Short = 70
	Private Const FLD_DTYP_DATA As Short = 71
	Private Const FLD_DATR_LOCK As Short = &H1000
	Private Const FLD_DATR_CLR As Short = &H1
	Private Const FLD_DATR_RIGHT As Short = &H10
	Private Const FLD_DATR_ZERO As Short = &H80
	Private Const FLD_NUM_NULL As Short = 0
	Private Const FLD_NUM_PRINTER As Short = 1
	Private Const FLD_NUM_DEC As Short = 2
	Private Const FLD_NUM_HEX As Short = 3
	Private Const FLD_NUM_ALPHA As Short = 4
	Private Const FLD_NUM_USER1 As Short = 10
	Private Const FLD_NUMF_ZERO As Short = &H1
	Private Const FLD_NUMF_SAVE2D As Short = &H1000
#End Region
#Region "変換マップ情報構造"
	''' <summary>
	''' Map record that LabelLoad stores in file order. LabelConvert is the only other code here
	''' that touches it.
	''' </summary>
	Public Structure T_LABEL_MAP
		Dim Version As Short
		Dim MapType As Short
		<VBFixedArray(7)> Dim MapSub() As Short
		Dim MapCdType As Short
		Dim MapSrcType As Short
		Dim MapSrcNo As Short
		Dim MapSrcRow As Short
		Dim MapSrcCol As Short
		Dim MapSrcDigit As Short
		Dim MapDstType As Short
		Dim MapDstNo As Short
		Dim MapDstRow As Short
		Dim MapDstCol As Short
		<VBFixedArray(3)> Dim MapVal() As Short
		<VBFixedArray(3)> Dim MapStr() As String
		Friend Sub Initialize() ' Redim any fixed length arrays
			ReDim MapSub(7), MapVal(3), MapStr(3)
		End Sub
	End Structure
	' Map Info
	Private Const FLD_MAP_NULL As Short = 0
	Private Const FLD_MAP_COPY As Short = 1
	Private Const FLD_MAP_CD As Short = 2
	Private Const FLD_MAP_NUM As Short = 10
	Private Const FLD_MAP_TBL As Short = 20
	Private Const FLD_MTYP_NULL As Short = 0
	Private Const FLD_MTYP_FIELD As Short = 1
	Private Const FLD_MTYP_DATA As Short = 2
#End Region
#Region "Common"
	''' <summary>
	''' Rectangle stored with each field. Area1 supplies fallback widths and heights in the
	''' converters, and the canvas size in BlockToLuna.
	''' </summary>
	Public Structure apRECT
		Dim rctLeft As Integer
		Dim rctTop As Integer
		Dim rctRight As Integer
		Dim rctBottom As Integer
	End Structure
#End Region
	''' <summary>
	''' Directory of the Luna output file, set by both entry points. It is the second root searched
	''' for images and blocks.
	''' </summary>
	Private dst_path As String = ""

	''' <summary>
	''' Loads a label file into info, field, fdata and fmap, expands block fields, runs LabelConvert
	''' and builds mPrtDef. It returns True only when every step succeeds. Errors are shown in a
	''' message box instead of being thrown. Tables are filled in place without clearing, and the
	''' counts only ever rise to the largest number seen.
	''' </summary>
	Public Function LabelLoad(ByVal fname As String) As Boolean
		Dim sw_open, sw_read As Boolean
		Dim msg_title As String
		Dim msg_fname As String
		Dim fno, iret As Integer
		Dim magic, lcount, msize As Short
		Dim lfld, tfld() As T_LABEL_FIELD
		Dim ldat As T_LABEL_DATA
		Dim lmap As T_LABEL_MAP
		Dim err_msg As String
		Dim blk_fname As String
		Dim block_cnt As Integer
		Dim bi As Integer
		Dim fxcnt As Short
		Dim over_sw As Boolean
		Dim i, j, k As Integer
		Dim clear_flg As Boolean
		Dim data_cnt As Short
		Dim map_cnt As Short
		Dim bdir As Short
		Dim wk_str As String

		Dim rtnSts As Boolean = False

		lfld = New T_LABEL_FIELD
		ldat = New T_LABEL_DATA
		lmap = New T_LABEL_MAP
		over_sw = False
		msg_title = clsMessage.Text("レイアウトファイル読込み")
		msg_fname = String.Format("[{0}] ", fname)
		fno = FreeFile()
		lfld.Initialize()
		ldat.Initialize()
		lmap.Initialize()
		ReDim tfld(1)
		Try
			' GetAttr throws when the file does not exist, so a missing file gets the same
			' open-failure message as a file that exists but cannot be opened.
			iret = CInt(GetAttr(fname))
			FileOpen(fno, fname, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
		Catch ex As Exception
			MsgBox(String.Format(clsMessage.Text("ファイルをオープンできません - {0}"), msg_fname), MsgBoxStyle.Exclamation, msg_title)
			sw_open = False
			' Jumps past the second Try, so FileClose is never reached for a file that was never
			' opened.
			GoTo lb_exit
		End Try
		err_msg = "レイアウトファイル読込みエラー"
		Try
			FileGet(fno, magic)
			FileGet(fno, msize)
			' Throwing here goes to the common Catch, which shows the message, and the Finally
			' still closes the file.
			If magic <> LABEL_FILE_MAGIC Then
				Throw New Exception(clsMessage.Text("データ内容が異常です"))
			End If
			If msize > LABEL_FILE_VERSION Then
				Throw New Exception(clsMessage.Text("データのバージョンが異なります"))
			End If
			FileGet(fno, info)
			' The stored printer name passes through the alias mapping before mPrtDef is built
			' from it.
			info.Printer = clsWingsCompatibility.PrtNameAlias(info.Printer)
			FileGet(fno, lcount)
			For i = 0 To lcount - 1
				FileGet(fno, lfld)
				' Keeps only top-level records whose FieldNo is in 1..OPTION_MAX_FIELD, at index
				' FieldNo - 1. A later record with the same number overwrites an earlier one.
				' Example: FieldNo 5 goes to field(4) and raises fcount to at least 5.
				If lfld.FieldNo > 0 And lfld.FieldNo <= OPTION_MAX_FIELD And lfld.BlockNo = 0 Then
					field(lfld.FieldNo - 1) = lfld
					If lfld.FieldNo > fcount Then
						fcount = lfld.FieldNo
					End If
				End If
			Next i
			' The data and map sections are optional: each is read only if the file has not ended.
			' A failed record read ends that section but keeps the records already stored.
			If Not EOF(fno) Then
				FileGet(fno, data_cnt)
				For i = 0 To data_cnt - 1
					Try
						FileGet(fno, ldat)
						If ldat.DataNo > 0 And ldat.DataNo <= OPTION_MAX_DATA Then
							fdata(ldat.DataNo - 1) = ldat
							If ldat.DataNo > dcount Then
								dcount = ldat.DataNo
							End If
						End If
					Catch ex As Exception
						Exit For
					End Try
				Next i
			End If
			If Not EOF(fno) Then
				FileGet(fno, map_cnt)
				For i = 0 To map_cnt - 1
					Try
						FileGet(fno, lmap)
						' Map records past the 256th are still read, which keeps the file position
						' moving, but they are dropped.
						If i < OPTION_MAX_MAP Then
							fmap(i) = lmap
							If i >= mcount Then
								mcount = CShort(i + 1)
							End If
						End If
					Catch ex As Exception
						Exit For
					End Try
				Next i
			End If
			' Block children are placed from index 129 upward. Any slot that already holds a field
			' is skipped, so loaded top-level fields in that range are left alone.
			fxcnt = 129
			' A VB For loop evaluates its end value once, so children appended here, which raise
			' fcount, are not scanned again for blocks.
			For i = 0 To fcount - 1
				With field(i)
					If .TypeId = enFieldTypeId.FLD_TYPE_BLOCK Then
						blk_fname = Trim(.FieldString)
						If blk_fname.Length > 0 Then
							blk_fname = BlockPathEx(blk_fname)
							' Passing the block's position, angle and face makes the child
							' positions absolute. Passing i + 1 as the parent number gives the
							' children a non-zero BlockNo. If the block file cannot be opened or
							' its header is rejected, block_cnt stays 0 and nothing is appended.
							BlockLoad(blk_fname, i + 1, .PosX, .PosY, .Angle, .PrtFace, .PrtColor, tfld, block_cnt)
							' The block field records how many children were read for it.
							.SubType1 = CShort(block_cnt)
							'	READ SUCCESSFULL
							For bi = 0 To block_cnt - 1
								' On overflow, over_sw is set and copying stops. The load still
								' finishes conversion and fails only after building mPrtDef.
								If fxcnt >= OPTION_MAX_FIELD Then
									over_sw = True
									Exit For
								End If
								' The Exit For inside this While leaves the bi loop, not just the
								' While.
								While field(fxcnt).TypeId <> enFieldTypeId.FLD_TYPE_NULL
									fxcnt = CShort(fxcnt + 1)
									If fxcnt >= OPTION_MAX_FIELD Then
										over_sw = True
										Exit For
									End If
								End While
								field(fxcnt) = tfld(bi)
								fxcnt = CShort(fxcnt + 1)
								' fcount grows to cover appended children. Example: the first
								' child stored at index 129 makes fcount at least 130.
								If fxcnt > fcount Then
									fcount = fxcnt
								End If
							Next bi
						End If
					End If
				End With
			Next i
			LabelConvert()
			' A zero second background color is replaced with a light gray default.
			If info.BgColor(1) = 0 Then
				info.BgColor(1) = RGB(230, 230, 230)
			End If
			mPrtDef = New clsPrinterCmmDef(info.Printer)
			' An unsupported printer fails the load even though the tables have already been
			' filled.
			If mPrtDef.PrtTypeId = clsPrinterCmmDef.enPrtDefTypeId.PRTDEF_ID_INVALID Then
				Throw New Exception(String.Format(clsMessage.Text("未対応のプリンターです ({0})"), info.Printer))
			End If
			If over_sw Then
				Throw New Exception(clsMessage.Text("フィールド数が上限を超えています"))
			End If
			rtnSts = True
		Catch ex As Exception
			MsgBox(msg_fname & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, msg_title)
		Finally
			' Runs on both success and failure paths after a successful open.
			FileClose(fno)
		End Try

lb_exit:
		Return rtnSts
	End Function
	''' <summary>
	''' Reads a block file into block_fld, rebases each accepted field on xbase, ybase and abase,
	''' and reports how many were kept in cnt. It shows no messages and returns False on any
	''' failure. block_fld is reallocated to lcount + 1 slots, and only the first cnt slots are
	''' filled.
	''' </summary>
	Public Function BlockLoad(ByVal fname As String, ByVal parent_fno As Integer, ByVal xbase As Integer, ByVal ybase As Integer, ByVal abase As Integer, ByVal face As Integer, ByVal fcol As Integer, ByRef block_fld() As T_LABEL_FIELD, ByRef cnt As Integer) As Boolean
		Dim sw_open, sw_read As Boolean
		Dim fno, iret As Integer
		Dim magic, lcount, msize As Short
		Dim lfld As T_LABEL_FIELD
		Dim err_msg As String

		Dim rtnSts As Boolean = False

		lfld = New T_LABEL_FIELD
		cnt = 0
		lfld.Initialize()
		Try
			iret = CInt(GetAttr(fname))
			fno = FreeFile()
			FileOpen(fno, fname, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
		Catch ex As Exception
			Return rtnSts
		End Try
		Try
			FileGet(fno, magic)
			FileGet(fno, msize)
			If magic <> BLOCK_FILE_MAGIC Then
				Throw New Exception(clsMessage.Text("ファイル内容が異常です"))
			End If
			If msize > BLOCK_FILE_VERSION Then
				Throw New Exception(clsMessage.Text("ファイルバージョンが異常です"))
			End If
			FileGet(fno, lcount)
			' The ReDim replaces the caller's array, so anything it held before is gone.
			ReDim block_fld(lcount)
			For i As Integer = 0 To lcount - 1
				FileGet(fno, lfld)
				' With a non-zero parent_fno, nested block fields are dropped, so expansion goes
				' only one level deep. With parent_fno 0, block fields are kept.
				If parent_fno = 0 Or lfld.TypeId <> enFieldTypeId.FLD_TYPE_BLOCK Then
					' The non-zero parent number marks these fields as children, and field_to_luna
					' skips any field with BlockNo other than 0. BlockToLuna passes 1 and resets
					' BlockNo to 0 before converting.
					lfld.BlockNo = CShort(parent_fno)
					' The stored values are relative to the block. They are copied into the Raw
					' fields because FieldAddAngle computes the placed values from them.
					lfld.RawPosX = lfld.PosX
					lfld.RawPosY = lfld.PosY
					lfld.RawAngle = lfld.Angle
					' FieldAddAngle reads line and reverse sizes from SpaceW/SpaceH, so line sizes
					' are copied there first. Reverse fields keep whatever SpaceW/SpaceH the file
					' holds.
					If lfld.TypeId = enFieldTypeId.FLD_TYPE_LINE Then
						lfld.SpaceW = lfld.SizeW
						lfld.SpaceH = lfld.SizeH
					End If
					FieldAddAngle(lfld, xbase, ybase, abase)
					' Validity is checked after rebasing. Invalid fields are neither stored nor
					' counted, and valid ones take the parent's face.
					If FieldValid(lfld) Then
						lfld.PrtFace = CType(face, enFieldFace)
						block_fld(cnt) = lfld
						cnt += 1
					End If
				End If
			Next i
			rtnSts = True
		Catch ex As Exception
		Finally
			FileClose(fno)
		End Try
		Return rtnSts

	End Function
	''' <summary>
	''' Builds a block file path: trailing spaces are trimmed from the name, .JPB is appended when
	''' there is no extension, and path_expand resolves the directory against DataPath.
	''' </summary>
	Private Function BlockPathEx(ByVal fpath As String) As String
		Dim dname As String = clsFileName.GetDirectoryName(fpath, "")
		Dim fname As String = clsFileName.GetFileNameWithoutExtension(fpath, "")
		Dim fext As String = clsFileName.GetExtension(fpath, "")

		fname = RTrim(fname)
		If fext.Length = 0 Then
			fname = fname & ".JPB"
		Else
			fname = fname & fext
		End If
		fname = path_expand(dname, fname)
		Return fname
	End Function
	''' <summary>
	''' An empty directory resolves to DataPath. A root with a colon at index 1, such as D:\x, or a
	''' root starting with a backslash is used as given. Anything else is appended to DataPath.
	''' Example: dname "GRP", fname "ITEM.JPB" and DataPath "C:\L" give "C:\L\GRP\ITEM.JPB".
	''' </summary>
	Private Function path_expand(ByRef dname As String, ByRef fname As String) As String
		Dim fdir As String
		Dim fpath_root As String
		If dname.Length = 0 Then
			fdir = DataPath
		Else
			fpath_root = Path.GetPathRoot(dname)
			If fpath_root.IndexOf(":"c) = 1 Then
				fdir = dname
			Else
				If Left(fpath_root, 1) = "\" Then
					fdir = dname
				Else
					fdir = DataPath & "\" & dname
				End If
			End If
		End If
		path_expand = Path.Combine(fdir, fname)
	End Function
#End Region
	''' <summary>
	''' Decides which block children are kept and which fields are converted. CHAR, BAR, BLOCK, TTF
	''' and PIC need a non-empty FieldString. PDF and QR need one that is not blank after trimming.
	''' LINE needs a positive width or height, CIRCLE a width, REVERSE and COPY both sizes, and IMG
	''' both FieldString and a non-blank SubStr1. Every other type, including NULL, is invalid. Len
	''' and Trim treat Nothing as empty.
	''' </summary>
	Private Function FieldValid(ByRef fld As T_LABEL_FIELD) As Boolean
		Dim rtnSts As Boolean = False
		Select Case fld.TypeId
			Case enFieldTypeId.FLD_TYPE_CHAR
				If Len(fld.FieldString) > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_BAR
				If Len(fld.FieldString) > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_BLOCK
				If Len(fld.FieldString) > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_LINE
				If fld.SizeW > 0 Or fld.SizeH > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_CIRCLE
				If fld.SizeW > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_TTF
				If Len(fld.FieldString) > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_PIC
				If Len(fld.FieldString) > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_REVERSE
				If fld.SizeW > 0 And fld.SizeH > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_COPY
				If fld.SizeW > 0 And fld.SizeH > 0 Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_PDF
				If Trim(fld.FieldString) <> "" Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_QR
				If Trim(fld.FieldString) <> "" Then
					rtnSts = True
				End If
			Case enFieldTypeId.FLD_TYPE_IMG
				If Len(fld.FieldString) > 0 And Trim(fld.SubStr1) <> "" Then
					rtnSts = True
				End If
			Case Else
		End Select
		Return rtnSts
	End Function
	''' <summary>
	''' Rotates the raw offset by the block angle around xbase/ybase. Only 0, 900, 1800 and 2700
	''' move the position; other angles leave PosX/PosY as they are. Example: raw (30, 10) at 900
	''' with base (100, 200) gives PosX 110, PosY 170. CShort throws when a result leaves the Short
	''' range, and that ends BlockLoad with False.
	''' </summary>
	Private Sub FieldAddAngle(ByRef fld As T_LABEL_FIELD, ByVal xbase As Integer, ByVal ybase As Integer, ByRef abase As Integer)
		Dim w, h As Integer

		Select Case abase
			Case 0
				fld.PosX = CShort(xbase + fld.RawPosX)
				fld.PosY = CShort(ybase + fld.RawPosY)
			Case 900
				fld.PosX = CShort(xbase + fld.RawPosY)
				fld.PosY = CShort(ybase - fld.RawPosX)
			Case 1800
				fld.PosX = CShort(xbase - fld.RawPosX)
				fld.PosY = CShort(ybase - fld.RawPosY)
			Case 2700
				fld.PosX = CShort(xbase - fld.RawPosY)
				fld.PosY = CShort(ybase + fld.RawPosX)
		End Select
		Select Case fld.TypeId
			' Lines and reverse areas get no Angle. Instead, width and height swap for 900 and
			' 2700, and the origin shifts so the box covers the rotated area. Example at 900: w 50
			' and h 5 give SizeW 5, SizeH 50, and PosX moves 5 to the left.
			Case enFieldTypeId.FLD_TYPE_LINE, enFieldTypeId.FLD_TYPE_REVERSE
				w = fld.SpaceW
				h = fld.SpaceH
				Select Case abase
					Case 0
						fld.SizeW = CShort(w)
						fld.SizeH = CShort(h)
					Case 900
						fld.PosX = CShort(fld.PosX - h)
						fld.SizeW = CShort(h)
						fld.SizeH = CShort(w)
					Case 1800
						fld.PosX = CShort(fld.PosX - w)
						fld.PosY = CShort(fld.PosY + h)
						fld.SizeW = CShort(w)
						fld.SizeH = CShort(h)
					Case 2700
						fld.PosY = CShort(fld.PosY + w)
						fld.SizeW = CShort(h)
						fld.SizeH = CShort(w)
				End Select
			Case Else
				' Other types add the block angle and wrap at 3600. Example: 2700 + 1800 gives
				' 900.
				fld.Angle = CShort((fld.RawAngle + abase) Mod 3600)
		End Select
	End Sub
	''' <summary>
	''' Applies the conversions chosen by DataConvertOptionNo to every used slot of the three
	''' tables. It returns True if any record changed, and returns False at once when the option is
	''' 0.
	''' </summary>
	Private Function LabelConvert() As Boolean
		Dim change_cnt As Integer
		Dim i As Integer

		If DataConvertOptionNo = 0 Then Return False
		change_cnt = 0
		For i = 0 To fcount - 1
			If FieldConvert(field(i)) Then
				change_cnt += 1
			End If
		Next
		For i = 0 To dcount - 1
			If DataConvert(fdata(i)) Then
				change_cnt += 1
			End If
		Next
		For i = 0 To mcount - 1
			If MapConvert(fmap(i)) Then
				change_cnt += 1
			End If
		Next
		Return (change_cnt > 0)
	End Function
	Private Function FieldConvert(ByRef fld As T_LABEL_FIELD) As Boolean
		Dim rtSts As Boolean = False
		Select Case DataConvertOptionNo
			Case 1 'UPC-A OCR余白調整オプション
				If fld.TypeId = enFieldTypeId.FLD_TYPE_BAR Then
					' SubType1 and SubType2 hold character codes, the same codes field_bar_to_luna
					' reads with Chr. Option 1 rewrites a bar field with codes "8"/"2" to "8"/"3".
					If fld.SubType1 = Asc("8"c) AndAlso fld.SubType2 = Asc("2"c) Then
						fld.SubType2 = Asc("3"c)
						rtSts = True
					End If
				End If
		End Select
		Return rtSts
	End Function
	Private Function DataConvert(ByRef dat As T_LABEL_DATA) As Boolean
		Dim rtSts As Boolean = False
		Select Case DataConvertOptionNo
			Case 1
		End Select
		Return rtSts
	End Function
	Private Function MapConvert(ByRef map As T_LABEL_MAP) As Boolean
		Dim rtSts As Boolean = False
		Select Case DataConvertOptionNo
			Case 1
		End Select
		Return rtSts
	End Function

	''' <summary>
	''' Converts a label file to a Luna file: sets both search roots, loads, derives head settings,
	''' copies printer and label settings, converts each valid field and saves. It returns False if
	''' loading fails or SaveAll reports failure.
	''' </summary>
	Public Function LabelToLuna(ByVal wings_file As String, ByVal luna_file As String) As Boolean
		Dim l_info_h As clsLabel.clsLabelInfo
		Dim prt_info As clsPrinterInfo
		Dim prt_h As clsPrinterCmmHead
		Dim l_size As SizeF
		Dim fno, hcnt, fcnt As Integer
		Dim dcnt As Integer() = New Integer() {1, 0}
		Dim w_dcnt As Integer
		Dim tcnt, speed As Integer
		Dim hedsift As Byte
		Dim hsel As Boolean()
		Dim i, j, k As Integer
		Dim luna_path As String
		Dim cf As Integer
		Dim wk_str As String
		Dim rtnSts As Boolean = False

		CurrentPath = clsFileName.GetDirectoryName(wings_file, "")
		dst_path = clsFileName.GetDirectoryName(luna_file, "")
		If Not LabelLoad(wings_file) Then
			Return rtnSts
		End If
		' Maps HedConfig to the front head count dcnt(0), the back head count dcnt(1) and the
		' enabled flags for heads 0..3. Example: 769 gives 2 front, 1 back, with heads 0-2
		' enabled. Unlisted values start from one front head, add a front head when two colors are
		' set, and add a back head when two faces are set.
		Select Case info.HedConfig
			Case 256
				hsel = New Boolean() {True, False, False, False}
			Case 768
				dcnt(0) = 2
				hsel = New Boolean() {True, True, False, False}
			Case 257
				dcnt(1) = 1
				hsel = New Boolean() {True, False, True, False}
			Case 769
				dcnt(0) = 2
				dcnt(1) = 1
				hsel = New Boolean() {True, True, True, False}
			Case 771
				dcnt(0) = 2
				dcnt(1) = 2
				hsel = New Boolean() {True, True, True, True}
			Case 1793
				dcnt(0) = 3
				dcnt(1) = 1
				hsel = New Boolean() {True, True, True, True}
			Case 3840
				dcnt(0) = 4
				hsel = New Boolean() {True, True, True, True}
			Case Else
				hsel = New Boolean() {True, False, False, False}
				If info.UseColor = enInfoPrtColor.INFO_PRT_COLOR2 Then
					dcnt(0) = 2
					hsel(1) = True
				End If
				If info.UseFace = enInfoPrtFace.INFO_PRT_FACE2 Then
					dcnt(1) = 1
					hsel(2) = True
				End If
		End Select
		' The label gets a second face exactly when a back head exists.
		hcnt = If(dcnt(1) > 0, 2, 1)
		' Example: info.Width 600 and Height 400 give a 60 x 40 label.
		l_size = New SizeF(CSng(info.Width) / 10, CSng(info.Height) / 10)
		Using label As New Luna.clsLabel(l_size, Color.White, hcnt)
			With label
				'	印字情報
				prt_info = .PrinterInfo
				prt_info.CmmPrinterName = info.Printer
				prt_info.Gap = info.Gap / 10
				prt_info.Peel = info.Peel / 10
				prt_info.CutAdjust = info.CutAdjust / 10
				prt_info.CutCount = info.CutCount
				prt_info.CutFeedBLP = info.CutFeed
				prt_info.HeadCountFront = dcnt(0)
				prt_info.HeadCountBack = dcnt(1)
				' The mask walks 1, 2, 4, 8 over HeadUpDown, one bit per head. Head 0 is always
				' up/down-enabled. Example: HeadUpDown 2 enables heads 0 and 1.
				hedsift = 1
				For i = 0 To info.HedAdjust.Length - 1
					prt_h = prt_info.HeadInfo(i)
					prt_h.HeadEnable = hsel(i)
					prt_h.HeadAdjust = info.HedAdjust(i) / 10
					prt_h.HeadXadjust = info.XposAdjust(i) / 10
					prt_h.HeadEnergy = info.HedEnergy(i)
					prt_h.HeadHistory = info.HedHistry(i)
					prt_h.HeadUpDown = If(i = 0 OrElse (info.HeadUpDown And hedsift) <> 0, True, False)
					' Head colors are stored as OLE color integers.
					prt_h.HeadColor = ColorTranslator.FromOle(info.FgColor(i))
					prt_h = Nothing
					hedsift <<= 1
				Next i
				prt_info.OffsetX = info.OffsetX / 10
				prt_info.OffsetY = info.OffsetY / 10
				prt_info.Direction1 = CType(info.Direction(0), clsPrinterInfo.enPrinterDirection)
				prt_info.Direction2 = CType(info.Direction(1), clsPrinterInfo.enPrinterDirection)
				prt_info.PrtSpeed = info.PrtSpeed
				prt_info.PrtStrobe = info.PrtStrobe
				prt_info.PrtLatch = info.PrtLatch
				prt_info.TagType = CType(info.TagType, clsPrinterInfo.enPrinterTagType)
				prt_info.TagEject = info.TagEject
				prt_info.HeadTestCount = info.HedTestCnt
				' Mark printing is turned on when the mark width or height is non-zero.
				prt_info.MarkPrint = info.MarkPos(1) <> 0 Or info.MarkPos(2) <> 0
				prt_info.MarkPos = info.MarkPos(0)
				prt_info.MarkWidth = info.MarkPos(1)
				prt_info.MarkHeight = info.MarkPos(2)
				prt_info.StopMode = CType(info.StopMode, clsPrinterInfo.enPrinterStopMode)
				prt_info.SepareteWhite = info.SepareteWhite
				prt_info.CmmBwThreshold = 0.15
				prt_info = Nothing
				l_info_h = .LabelInfo
				l_info_h.Comment = info.Remark
				l_info_h.TaxType = CType(info.TaxRound, clsLabel.enTaxType)
				l_info_h = Nothing
				' Block children have a non-zero BlockNo and are rejected inside field_to_luna, so
				' only top-level fields are converted. Block fields themselves are converted into
				' Block references.
				For i = 0 To fcount - 1
					If FieldValid(field(i)) Then
						field_to_luna(label, field(i))
					End If
				Next i
				If .SaveAll(luna_file) Then
					rtnSts = True
				End If
			End With
		End Using
		Return rtnSts
	End Function
	''' <summary>
	''' Converts one block file to a Luna block: loads it as parent 1 at origin and angle 0, so
	''' positions stay as stored and nested blocks are dropped. Sizes a one-face canvas from the
	''' fields, converts them, and saves the layout fields of face 0.
	''' </summary>
	Public Function BlockToLuna(ByVal wings_file As String, ByVal luna_file As String) As Boolean
		Dim fld(0) As T_LABEL_FIELD
		Dim l_size As RectangleF
		Dim fcnt, hcnt As Integer
		Dim wk_str As String

		Dim rtnSts As Boolean = False

		CurrentPath = clsFileName.GetDirectoryName(wings_file, "")
		dst_path = clsFileName.GetDirectoryName(luna_file, "")
		ReDim fld(0)
		If Not BlockLoad(wings_file, 1, 0, 0, 0, 0, 0, fld, fcnt) Then
			Return rtnSts
		End If
		' Block files carry no printer header, yet the converters need mPrtDef, so a fixed
		' definition is used.
		mPrtDef = New clsPrinterCmmDef("VP-3000(12)")
		l_size = RectangleF.Empty
		For i As Integer = 0 To fcnt - 1
			If FieldValid(fld(i)) Then
				With fld(i)
					' The canvas takes the largest Area1 right and bottom among valid fields.
					' Example: rights of 400 and 620 give a width of 62 after scaling.
					l_size.Width = Math.Max(l_size.Width, .Area1.rctRight)
					l_size.Height = Math.Max(l_size.Height, .Area1.rctBottom)
				End With
			End If
		Next i
		l_size.Size = New SizeF(l_size.Width / 10, l_size.Height / 10)
		Using label As New Luna.clsLabel(l_size.Size, Color.White, 1)
			With label
				For i As Integer = 0 To fcnt - 1
					If FieldValid(fld(i)) Then
						' BlockLoad stamped BlockNo 1, and field_to_luna skips any non-zero
						' BlockNo, so it is cleared before conversion.
						fld(i).BlockNo = 0
						field_to_luna(label, fld(i))
					End If
				Next i
				With label(0)(clsLabel.enLayer.Layout)
					If label.SaveBlock(luna_file, .Fields, True) Then
						rtnSts = True
					End If
				End With
			End With
		End Using
		Return rtnSts
	End Function
	''' <summary>
	''' Creates a Luna field for one old record, applies the common properties, runs the
	''' type-specific converter, and adds the field to the layout layer of face 0 or 1. It returns
	''' Nothing and adds nothing for block children and for types without a mapping. f_typeid is the
	''' subtype passed to the constructor.
	''' </summary>
	Private Function field_to_luna(ByVal parent As Luna.clsLabel, ByVal old As T_LABEL_FIELD) As Luna.clsLayoutField
		Dim fld As Luna.clsLayoutField
		Dim f_type As clsLayoutField.enFieldType = clsLayoutField.enFieldType.Empty
		Dim f_typeid As Integer = 0
		Dim head As Integer
		Dim wk_str As String

		If old.BlockNo <> 0 Then
			Return Nothing
		End If
		Select Case old.TypeId
			Case enFieldTypeId.FLD_TYPE_CHAR
				f_type = clsLayoutField.enFieldType.Text
				f_typeid = 10
			Case enFieldTypeId.FLD_TYPE_TTF
				f_type = clsLayoutField.enFieldType.Text
				f_typeid = 20
			Case enFieldTypeId.FLD_TYPE_BAR
				f_type = clsLayoutField.enFieldType.Barcode
				f_typeid = 10
			Case enFieldTypeId.FLD_TYPE_LINE
				f_type = clsLayoutField.enFieldType.Shape
				f_typeid = 10
			Case enFieldTypeId.FLD_TYPE_CIRCLE
				f_type = clsLayoutField.enFieldType.Shape
				f_typeid = 50
			Case enFieldTypeId.FLD_TYPE_PDF
				f_type = clsLayoutField.enFieldType.Barcode
				f_typeid = 80
			Case enFieldTypeId.FLD_TYPE_QR
				f_type = clsLayoutField.enFieldType.Barcode
				f_typeid = 70
			Case enFieldTypeId.FLD_TYPE_IMG
				f_type = clsLayoutField.enFieldType.GridImage
			Case enFieldTypeId.FLD_TYPE_PIC
				f_type = clsLayoutField.enFieldType.Image
			Case enFieldTypeId.FLD_TYPE_BLOCK
				f_type = clsLayoutField.enFieldType.Block
			Case enFieldTypeId.FLD_TYPE_REVERSE
				f_type = clsLayoutField.enFieldType.Shape
				Return Nothing
			Case enFieldTypeId.FLD_TYPE_COPY
				f_type = clsLayoutField.enFieldType.Shape
				Return Nothing
			Case Else
				Return Nothing
		End Select
		fld = New Luna.clsLayoutField(parent, f_type, f_typeid)
		With fld
			If old.FieldName IsNot Nothing Then
				.Name = old.FieldName
			End If
			.X = old.PosX / 10
			.Y = old.PosY / 10
			If (old.FieldFlag And (enFieldFlag.FLD_FLAG_NOEDIT Or enFieldFlag.FLD_FLAG_NOSELECT)) <> 0 Then
				.LockFlag = True
			End If
			If (old.FieldFlag And enFieldFlag.FLD_FLAG_NOINPUT) <> 0 Then
				.Input = False
			End If
			' Angles other than 900, 1800 and 2700 leave Direction at its default.
			Select Case old.Angle
				Case 900
					.Direction = 1
				Case 1800
					.Direction = 2
				Case 2700
					.Direction = 3
			End Select
			' -1 means no stored color, which keeps the default foreground.
			If old.FgColor <> -1 Then
				.ForeColor = ColorTranslator.FromOle(old.FgColor)
			End If
			.PrintHead = Luna.clsPrinterInfo.enPrinterHead.Head1
			' Color index 0 selects the default head, and 1..3 select heads 2..4. Any other value
			' gives a gray, non-printing field.
			Select Case old.PrtColor
				Case enFieldColor.FLD_COLOR_0
					.PrintHead = Luna.clsPrinterInfo.enPrinterHead.HeadDefault
				Case enFieldColor.FLD_COLOR_1
					.PrintHead = Luna.clsPrinterInfo.enPrinterHead.Head2
				Case enFieldColor.FLD_COLOR_2
					.PrintHead = Luna.clsPrinterInfo.enPrinterHead.Head3
				Case enFieldColor.FLD_COLOR_3
					.PrintHead = Luna.clsPrinterInfo.enPrinterHead.Head4
				Case Else
					.ForeColor = Color.Gray
					.PrintHead = Luna.clsPrinterInfo.enPrinterHead.HeadDefault
					.Print = False
			End Select
			Select Case old.TypeId
				Case enFieldTypeId.FLD_TYPE_CHAR
					field_char_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_TTF
					field_ttf_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_BAR
					field_bar_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_LINE
					field_line_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_CIRCLE
					field_circle_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_PDF
					field_pdf_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_QR
					field_qr_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_IMG
					field_img_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_PIC
					field_pic_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_BLOCK
					field_block_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_REVERSE
					field_reverse_to_luna(old, fld)
				Case enFieldTypeId.FLD_TYPE_COPY
					field_copy_to_luna(old, fld)
			End Select
		End With
		head = 0
		' A face-1 field falls back to face 0 when the label has only one face.
		If old.PrtFace = enFieldFace.FLD_FACE_1 Then
			If parent.LabelFaceCount > 1 Then
				head = 1
			End If
		End If
		parent(head)(clsLabel.enLayer.Layout).Fields.Add(fld)
		Return fld
	End Function
	''' <summary>
	''' Printer-font text. If SearchPrtDefChar finds no definition for the font code in SubType1,
	''' the field keeps only its common properties. Size is either SizeW/SizeH times the
	''' definition's cell size in dots, or a magnification-table lookup when CharMagSpecial is set.
	''' Example: SizeW 2 with CharSizeW 12 gives w = 24 dots.
	''' </summary>
	Private Sub field_char_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		Dim prt_def As Luna.clsPrinterCmmDef.stPrtDefChar
		Dim w, h As Integer
		Dim kanji As Short
		Dim wk_str As String

		With fld
			prt_def = New Luna.clsPrinterCmmDef.stPrtDefChar
			If mPrtDef.SearchPrtDefChar(old.SubType1, prt_def) < 0 Then
				Exit Sub
			End If
			w = 0
			h = 0
			If prt_def.CharMagSpecial = 0 Then
				w = CShort(old.SizeW * prt_def.CharSizeW)
				h = CShort(old.SizeH * prt_def.CharSizeH)
			Else
				mPrtDef.SearchPrtCharSize(old.SizeW, prt_def.CharMagDef, w, h)
			End If
			' A non-zero Direction swaps the width and height.
			If old.Direction = 0 Then
				.FontHeight = mPrtDef.PrtDotToMm2(h)
				.FontWidth = mPrtDef.PrtDotToMm2(w)
			Else
				.FontHeight = mPrtDef.PrtDotToMm2(w)
				.FontWidth = mPrtDef.PrtDotToMm2(h)
			End If
			If old.SubType2 <> 0 OrElse prt_def.CharDispBold <> 0 Then
				.FontStyle = .FontStyle Or FontStyle.Bold
			End If
			If prt_def.CharDispItalic <> 0 Then
				.FontStyle = .FontStyle Or FontStyle.Italic
			End If
			.FontName = prt_def.CharDispFont
			.TextCharGap = CSng(old.SpaceW) / 10

			' Line height is the gap plus the font height, set only when SpaceH > 0. Example:
			' SpaceH 20 and FontHeight 3 give 5.
			If old.SpaceH > 0 Then
				.TextLineHeight = (CSng(old.SpaceH) / 10) + .FontHeight
			End If
			' Only the first matching alignment bit counts: right wins over center, and center
			' over left.
			If (old.SubType3 And 1) <> 0 Then
				.TextAlignment = Luna.clsLayoutFormat.enAlignment.RightCenter
			ElseIf (old.SubType3 And 2) <> 0 Then
				.TextAlignment = Luna.clsLayoutFormat.enAlignment.CenterCenter
			ElseIf (old.SubType3 And 4) <> 0 Then
				.TextAlignment = Luna.clsLayoutFormat.enAlignment.LeftCenter
			End If
			' An explicit SubType4 sets the width. Otherwise aligned text takes the Area1 width,
			' and unaligned text keeps the default width.
			If old.SubType4 > 0 Then
				.Width = CSng(old.SubType4) / 10
			Else
				If .TextAlignment <> Luna.clsLayoutFormat.enAlignment.No Then
					.Width = CSng(System.Math.Abs(old.Area1.rctRight - old.Area1.rctLeft)) / 10
				End If
			End If
			' Only the first matching format bit applies. The custom-format bit passes the raw
			' format string from SubStr1 through TextFormatOld.
			If (old.SubType3 And 256) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Currency
			ElseIf (old.SubType3 And 512) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Comma
			ElseIf (old.SubType3 And 4096) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Percent
			ElseIf (old.SubType3 And enFieldEdit.FLD_EDIT_FORMAT) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Empty
				.TextFormatOld = old.SubStr1
			End If
			If old.FieldString IsNot Nothing Then
				' Fonts marked as kanji get their text widened to full-width characters.
				If prt_def.CharAtrKanji <> 0 Then
					.Text = StrConv(old.FieldString, VbStrConv.Wide)
				Else
					.Text = old.FieldString
				End If
			End If
		End With
	End Sub
	''' <summary>
	''' TrueType text. Fonts that clsCareFontGDI lists are diverted to the grid-image path. Sizes
	''' come straight from SizeH/SizeW divided by 10, with no printer lookup, and a SizeW of 0 keeps
	''' the default font width.
	''' </summary>
	Private Sub field_ttf_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld
			If Luna.clsCareFontGDI.FontNames.Contains(old.SubStr3) Then
				field_care_to_luna(old, fld)
				Exit Sub
			End If
			.FontName = old.SubStr3
			.FontHeight = CSng(old.SizeH) / 10
			If old.SizeW > 0 Then
				.FontWidth = CSng(old.SizeW) / 10
			End If
			.TextCharGap = CSng(old.SpaceW) / 10
			If old.SpaceH > 0 Then
				.TextLineHeight = (CSng(old.SpaceH) / 10) + .FontHeight
			End If
			If (old.Attr And enFieldAttribute.FLD_ATR_TBOLD) <> 0 Then
				.FontStyle = .FontStyle Or FontStyle.Bold
			End If
			If (old.Attr And enFieldAttribute.FLD_ATR_TITALIC) <> 0 Then
				.FontStyle = .FontStyle Or FontStyle.Italic
			End If
			If (old.Attr And enFieldAttribute.FLD_ATR_TULINE) <> 0 Then
				.FontStyle = .FontStyle Or FontStyle.Underline
			End If
			If (old.Attr And enFieldAttribute.FLD_ATR_THLINE) <> 0 Then
				.FontStyle = .FontStyle Or FontStyle.Strikeout
			End If
			If (old.SubType3 And 1) <> 0 Then
				.TextAlignment = Luna.clsLayoutFormat.enAlignment.RightCenter
			ElseIf (old.SubType3 And 2) <> 0 Then
				.TextAlignment = Luna.clsLayoutFormat.enAlignment.CenterCenter
			ElseIf (old.SubType3 And 4) <> 0 Then
				.TextAlignment = Luna.clsLayoutFormat.enAlignment.LeftCenter
			End If
			If old.SubType4 > 0 Then
				.Width = CSng(old.SubType4) / 10
			Else
				If .TextAlignment <> Luna.clsLayoutFormat.enAlignment.No Then
					' Unlike printer-font text, the width taken from Area1 gets 1 added.
					.Width = (CSng(System.Math.Abs(old.Area1.rctRight - old.Area1.rctLeft)) / 10) + 1
				End If
			End If
			If (old.SubType3 And 256) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Currency
			ElseIf (old.SubType3 And 512) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Comma
			ElseIf (old.SubType3 And 4096) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Percent
			ElseIf (old.SubType3 And enFieldEdit.FLD_EDIT_FORMAT) <> 0 Then
				.TextFormat = Luna.clsLayoutFormat.enFormat.Empty
				.TextFormatOld = old.SubStr1
			End If
			If old.FieldString IsNot Nothing Then
				.Text = old.FieldString
			End If
		End With
	End Sub
	''' <summary>
	''' Re-types the field as a grid image. Each character of FieldString becomes its three-digit
	''' index in the font's character string, with tabs between characters and newlines between
	''' lines. Example: with "A" at index 5 and "B" at 12, "AB" becomes 005, tab, 012.
	''' </summary>
	Private Sub field_care_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		Dim head As Single
		Dim fname, care_name As String
		Dim careArray() As String
		Dim careSb As System.Text.StringBuilder
		Dim digitAry() As Char
		Dim digitSb As System.Text.StringBuilder
		Dim cnt, i, no As Integer
		Dim idx As Integer
		Dim val_str As String

		With fld
			fname = old.SubStr3
			care_name = Luna.clsCareFontGDI.FontChars(fname)
			.Type = Luna.clsLayoutField.enFieldType.GridImage
			head = CSng(old.SizeH) / 10
			' The position shifts by the character height along the rotated axis: X decreases at
			' 900, Y increases at 1800, X increases at 2700, and Y decreases for every other
			' angle.
			Select Case old.Angle
				Case 900
					.X = .X - head
				Case 1800
					.Y = .Y + head
				Case 2700
					.X = .X + head
				Case Else
					.Y = .Y - head
			End Select
			.GridImageName = fname
			.GridGroupName = ""
			.GridItemSize = New SizeF(CSng(old.SizeW) / 10, CSng(old.SizeH) / 10)
			.GridGap = New PointF(CSng(old.SpaceW) / 10, CSng(old.SpaceH) / 10)
			.GridItemSpaceCut = False
			careArray = Split(old.FieldString, vbCrLf)
			careSb = New System.Text.StringBuilder()
			For i = 0 To careArray.Length - 1
				digitAry = careArray(i).ToCharArray()
				digitSb = New System.Text.StringBuilder()
				cnt = 0
				For no = 0 To digitAry.Length - 1
					val_str = ""
					idx = care_name.IndexOf(digitAry(no))
					If idx >= 0 Then
						val_str = idx.ToString("000")
					End If
					' Characters missing from the set still add a tab but no value, so the
					' following items keep their columns. A line with no known characters is
					' dropped.
					If no > 0 Then
						digitSb.Append(ControlChars.Tab)
					End If
					If val_str.Length > 0 Then
						digitSb.Append(val_str)
						cnt += 1
					End If
				Next
				If cnt > 0 Then
					If i > 0 Then
						careSb.AppendLine()
					End If
					careSb.Append(digitSb.ToString())
				End If
			Next i
			.GridKey = careSb.ToString()
			.GridOverlay = True
		End With
	End Sub
	''' <summary>
	''' SubType1 holds the barcode code character, which selects both the printer definition and the
	''' Luna symbology. If no definition matches, only the common properties are set.
	''' </summary>
	Private Sub field_bar_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		Dim prt_def As Luna.clsPrinterCmmDef.stPrtDefBar
		Dim b_txt As String
		Dim b_typ As clsLayoutField.enFieldBarcodeType
		Dim wk_str As String

		With fld
			prt_def = New Luna.clsPrinterCmmDef.stPrtDefBar
			If mPrtDef.SearchPrtDefBar(old.SubType1, prt_def) < 0 Then
				Exit Sub
			End If
			b_txt = old.FieldString
			Try
				' The text is narrowed to half-width characters. If that conversion throws, the
				' barcode text becomes empty.
				b_txt = StrConv(b_txt, VbStrConv.Narrow)
			Catch ex As Exception
				b_txt = ""
			End Try
			' A code character not listed here leaves b_typ at zero.
			Select Case Chr(old.SubType1)
				Case "4"c, "5"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.JAN
					.BarcodeZoom = 80
					.BarcodeJanSize = Luna.clsLayoutField.enFieldBarcodeJanSize.Reduction
				Case "6"c, "7"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.JAN
					.BarcodeJanSize = Luna.clsLayoutField.enFieldBarcodeJanSize.Normal
				' For these two types, the first and last characters of the text become the start
				' and stop characters and are removed from the text. Example: "A1234B" gives start
				' A, stop B and text "1234".
				Case "8"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.CodeBar
					.BarcodeCheckDigit = False
					.BarcodeStartChar = b_txt.First()
					.BarcodeStopChar = b_txt.Last()
					b_txt = b_txt.Substring(1, b_txt.Length - 2)
				Case "9"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.Code39
					.BarcodeCheckDigit = False
					.BarcodeStartChar = b_txt.First()
					.BarcodeStopChar = b_txt.Last()
					b_txt = b_txt.Substring(1, b_txt.Length - 2)
				Case "B"c, "C"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.UPC
					.BarcodeZoom = 80
					.BarcodeJanSize = Luna.clsLayoutField.enFieldBarcodeJanSize.Reduction
				Case "D"c, "E"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.UPC
					.BarcodeJanSize = Luna.clsLayoutField.enFieldBarcodeJanSize.Normal
				Case "="c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.Code93
				Case ";"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.Code128
					.BarcodeCodeSet = Luna.clsLayoutField.enFieldBarcodeCodeSets.CodeSetA
				Case ":"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.Code128
					.BarcodeCodeSet = Luna.clsLayoutField.enFieldBarcodeCodeSets.CodeSetB
				Case "<"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.Code128
					.BarcodeCodeSet = Luna.clsLayoutField.enFieldBarcodeCodeSets.CodeSetC
				Case "S"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.Code128
					.BarcodeCodeSet = Luna.clsLayoutField.enFieldBarcodeCodeSets.CodeSetAuto
				Case "1"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.TwoOfFive
					.Barcode2of5Type = Luna.clsLayoutField.enFieldBarcode2of5Type.Industrial
					.BarcodeCheckDigit = False
				Case "2"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.TwoOfFive
					.Barcode2of5Type = Luna.clsLayoutField.enFieldBarcode2of5Type.Matrix
					.BarcodeCheckDigit = False
				Case "3"c
					b_typ = Luna.clsLayoutField.enFieldBarcodeType.TwoOfFive
					.Barcode2of5Type = Luna.clsLayoutField.enFieldBarcode2of5Type.Interleaved
					.BarcodeCheckDigit = False
			End Select
			.BarcodeType = b_typ
			.BarcodeWidth = 0
			.BarcodeHeight = CSng(old.SizeH) / 10
			.BarcodeHuman = (old.Attr And 2) <> 0
			' Guard bars are set only when the printer definition marks the bar as JAN-style.
			' Otherwise BarcodeHige keeps its default.
			If prt_def.BarAtrJan <> 0 Then
				.BarcodeHige = (old.Attr And 4) <> 0
			End If
			If b_txt IsNot Nothing Then
				.BarcodeText = b_txt
			End If
			' SubType2 is a character code that is passed through unchanged as the printer
			' command.
			.BarcodeCmm = Chr(old.SubType2).ToString
		End With
	End Sub
	''' <summary>
	''' The old position is moved up by the height. A zero width or height gives a line; otherwise a
	''' box. The thickness is SubType2 in dots. Style 3 (FILL) has no mapping and keeps the default
	''' line style.
	''' </summary>
	Private Sub field_line_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld
			.Width = CSng(old.SizeW) / 10
			.Height = CSng(old.SizeH) / 10
			.Y -= .Height
			If .Width = 0 Then
				.ShapeType = Luna.clsLayoutField.enFieldShapeType.Line
			ElseIf .Height = 0 Then
				.ShapeType = Luna.clsLayoutField.enFieldShapeType.Line
			Else
				.ShapeType = Luna.clsLayoutField.enFieldShapeType.Box
			End If
			.LineBold = mPrtDef.PrtDotToMm2(old.SubType2)
			Select Case old.SubType1
				Case enFieldLinestyle.FLD_LINE_SOLID
					.LineStyle = Drawing2D.DashStyle.Solid
				Case enFieldLinestyle.FLD_LINE_DASH
					.LineStyle = Drawing2D.DashStyle.Dash
			End Select
		End With
	End Sub
	Private Sub field_circle_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld
		End With
	End Sub
	Private Sub field_pdf_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld
			' With the column attribute set, SpaceW and SpaceH are column and row counts.
			' Otherwise SizeW and SizeH give the symbol width and height.
			If (old.Attr And enFieldPDF.FLD_ATR_PCOLMN) <> 0 Then
				.BarcodePdfColumn = old.SpaceW
				.BarcodePdfRow = old.SpaceH
			Else
				.Width = CSng(old.SizeW) / 10
				.Height = CSng(old.SizeH) / 10
			End If
			.BarcodePdfRatio = 1.5
			If old.FieldString IsNot Nothing Then
				.BarcodeText = old.FieldString
			End If
		End With
	End Sub
	Private Sub field_qr_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld
			' SubType5 values 1..40 pass through as the QR version; anything else is automatic.
			' SubType4 0 or 1 picks the model, and SubType1 is a character code for the error
			' level.
			Select Case old.SubType5
				Case 1 To 40
					.BarcodeQrType = old.SubType5
				Case Else
					.BarcodeQrType = Luna.clsLayoutField.enFieldBarcodeQrType.QRAuto
			End Select
			Select Case old.SubType4
				Case 0
					.BarcodeQrModel = Luna.clsLayoutField.enFieldBarcodeQrModel.QRModel1
				Case 1
					.BarcodeQrModel = Luna.clsLayoutField.enFieldBarcodeQrModel.QRModel2
			End Select
			Select Case Chr(old.SubType1)
				Case "L"c
					.BarcodeQrLevel = Luna.clsLayoutField.enFieldBarcodeQrLevel.QRLevelL
				Case "M"c
					.BarcodeQrLevel = Luna.clsLayoutField.enFieldBarcodeQrLevel.QRLevelM
				Case "Q"c
					.BarcodeQrLevel = Luna.clsLayoutField.enFieldBarcodeQrLevel.QRLevelQ
				Case "H"c
					.BarcodeQrLevel = Luna.clsLayoutField.enFieldBarcodeQrLevel.QRLevelH
			End Select
			' A mask of 10 means automatic. Other masks are offset by one, so a stored 0 becomes
			' enum value 1.
			Select Case old.SubType2
				Case 10
					.BarcodeQrMask = Luna.clsLayoutField.enFieldBarcodeQrMask.AutoMask
				Case Else
					.BarcodeQrMask = CType(old.SubType2 + 1, clsLayoutField.enFieldBarcodeQrMask)
			End Select
			' The module width comes from SizeH. The / operator is floating-point, so 15 gives
			' 1.5.
			.BarcodeWidth = CSng(old.SizeH / 10)
			If old.FieldString IsNot Nothing Then
				.BarcodeText = old.FieldString
			End If
		End With
	End Sub
	''' <summary>
	''' Grid image named after the file name in FieldString, in group "WINGS". Each SubStr1 line is
	''' split on commas, quotes are removed, only items at even positions 0..22 are read (at most
	''' 12), and each loses its first character. Example: "xA","n","xB" becomes A, tab, B.
	''' </summary>
	Private Sub field_img_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		Dim img_array() As String
		Dim key_sb As System.Text.StringBuilder
		Dim item_array() As String
		Dim item_sb As System.Text.StringBuilder
		Dim item_cnt, w_cnt, w1_cnt As Integer
		Dim item_val As String

		With fld
			.GridImageName = clsFileName.GetFileName(old.FieldString, "")
			.GridGroupName = "WINGS"
			.GridItemSize = New SizeF(CSng(old.SizeW) / 10, CSng(old.SizeH) / 10)
			.GridGap = New PointF(CSng(old.SpaceW) / 10, CSng(old.SpaceH) / 10)
			.GridItemSpaceCut = False
			img_array = Split(old.SubStr1, vbCrLf)
			key_sb = New System.Text.StringBuilder()
			' SubStr1 holds up to three key lines.
			For w_cnt = 0 To Math.Min(2, img_array.Length - 1)
				item_array = Split(img_array(w_cnt), ",")
				item_sb = New System.Text.StringBuilder()
				item_cnt = 0
				w1_cnt = 0
				While True
					If w1_cnt >= item_array.Length Then Exit While
					item_val = item_array(w1_cnt).Replace("""", "")
					' An empty item still adds its tab, so later items keep their columns. A line
					' with no non-empty items is dropped.
					If w1_cnt > 0 Then
						item_sb.Append(ControlChars.Tab)
					End If
					If item_val.Length > 0 Then
						item_sb.Append(item_val.Substring(1))
						item_cnt += 1
					End If
					w1_cnt += 2
					If w1_cnt > 23 Then Exit While
				End While
				If item_cnt > 0 Then
					If w_cnt > 0 Then
						key_sb.AppendLine()
					End If
					key_sb.Append(item_sb.ToString())
				End If
			Next w_cnt
			.GridKey = key_sb.ToString()
			.GridOverlay = True
		End With
	End Sub
	Private Sub field_pic_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		Dim img_path As String
		Dim src_path As String
		Dim wk_str As String

		With fld
			' A zero stored size falls back to the Area1 extent on that axis.
			.Width = CSng(old.SizeW) / 10
			.Height = CSng(old.SizeH) / 10
			If .Width = 0 Then
				.Width = CSng(old.Area1.rctRight - old.Area1.rctLeft) / 10
			End If
			If .Height = 0 Then
				.Height = CSng(old.Area1.rctBottom - old.Area1.rctTop) / 10
			End If
			If old.FieldString IsNot Nothing Then
				' The image is searched for in CurrentPath, then dst_path. If it is not found, the
				' stored path is kept as given.
				src_path = String.Concat(CurrentPath, ";", dst_path)
				img_path = clsFileName.SearchFile(clsFileName.enFileType.Image, old.FieldString, src_path, SearchOption.TopDirectoryOnly, False)
				If img_path.Length > 0 Then
					.ImageFileName = img_path
				Else
					.ImageFileName = old.FieldString
				End If
			End If
		End With
	End Sub
	''' <summary>
	''' Looks for the block by name in CurrentPath, dst_path and the directory BlockPathEx resolves.
	''' A match sets the full name. Otherwise the stored path is split at its first backslash, so
	''' "GRP\ITEM" gives group GRP and name ITEM. A path with no backslash, or one starting with a
	''' backslash, becomes the name as a whole.
	''' </summary>
	Private Sub field_block_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		Dim dname, fname, grp, src_path, fpath As String
		Dim idx As Integer
		Dim wk_str As String

		With fld
			If old.FieldString IsNot Nothing Then
				fpath = old.FieldString
				dname = clsFileName.GetDirectoryName(BlockPathEx(fpath), "")
				fname = clsFileName.GetFileNameWithoutExtension(fpath, "")
				src_path = String.Concat(CurrentPath, ";", dst_path, If(dname.Length > 0, ";" & dname, ""))
				grp = clsFileName.SearchFile(clsFileName.enFileType.Block, fname, src_path, SearchOption.TopDirectoryOnly, False)
				If grp.Length > 0 Then
					.BlockFullName = grp
				Else
					idx = fpath.IndexOf("\")
					If idx > 0 Then
						.BlockGroupName = fpath.Substring(0, idx)
						.BlockName = fpath.Substring(idx + 1)
					Else
						.BlockName = fpath
					End If
				End If
			End If
		End With
	End Sub
	Private Sub field_reverse_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld
		End With
	End Sub
	Private Sub field_copy_to_luna(ByRef old As T_LABEL_FIELD, ByRef fld As Luna.clsLayoutField)
		With fld

		End With
	End Sub
End Class
End Namespace
