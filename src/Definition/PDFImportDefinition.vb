' Holds settings for the PDF import: the positions of the command-line arguments, two fixed file
' paths, and fields that are set during an import.
Namespace Definition
	Friend Class PDFImportDefinition

		''' <summary>
		''' MaximumNumber, 5, is the argument count, one more than the highest index,
		''' ConstructionNumber = 4.
		''' </summary>
		Friend Enum ArgIndex

			''' <summary> 引数の数 </summary>
			MaximumNumber = 5

			''' <summary> アカウントＩＤ </summary>
			AccountId = 0

			''' <summary> 作業区分 </summary>
			WorkKubun = 1

			''' <summary> 発注機関コード </summary>
			ContractingAgencyCode = 2

			''' <summary> ファイルアドレス </summary>
			FileAdress = 3

			''' <summary> 工事番号 </summary>
			ConstructionNumber = 4

		End Enum

		''' <summary>
		''' ２次元配列の１次元目を工事番号とする(一行目の最大文字(9)のため)
		''' </summary>
		Friend Const ConstrunctionNumber As String = "00001"

		Public Sub New()

		End Sub

		Public ReadOnly IniFilePath As String = "E:\Users\sampleuser\Work\SampleCompany\SampleEstimate2017.NET\bin\発注機関判定.INI"

		Public ReadOnly TanFilePath As String = "E:\Users\sampleuser\Work\SampleCompany\SampleEstimate2017.NET\bin\TAN.INI"

		Private _tanHyoKind As String = ""
		Friend Property TanHyoKind() As String
			Get
				Return _tanHyoKind
			End Get
			Set(ByVal Value As String)
				_tanHyoKind = Value
			End Set
		End Property

		Private _ConstNo As Integer = 0
		Friend Property ConstNo() As Integer
			Get
				Return _ConstNo
			End Get
			Set(ByVal Value As Integer)
				_ConstNo = Value
			End Set
		End Property

		''' <summary>
		''' The upper bound is 4, so the array holds five entries, indices 0 to 4.
		''' </summary>
		Public TanIni(4) As String

		Public ConstName As String = ""

		Public ConstPlace As String = ""


	End Class
End Namespace
