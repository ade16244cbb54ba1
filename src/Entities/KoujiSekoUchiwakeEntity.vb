Imports Robin.Common.Security

Namespace Entities
	''' <summary>
	''' wk_kj_sekouchiwake_d 工事施工内訳明細情報.
	'''  工事番号　： 辞書区分(1) + 辞書番号(2) + 通算(5)
	'''  工事明細番号　：
	'''  工事明細サブＩＤ　：
	'''  内訳番号　：
	'''  共通コード　：
	'''  ローカルコード　：
	'''  名称　：
	'''  規格　：
	'''  摘要　：
	'''  数量　：
	'''  単位コード　：
	'''  単位名　：
	'''  機械構成比　：
	'''  労務構成比　：
	'''  材料構成比　：
	'''  市価単価構成比　：
	'''  標準単価　： 機械構成比 + 労務構成比 + 材料構成比 + 市価単価構成比
	'''  工事直接工事費　：　（ 数量　×　材料単価　、　数量　×　労務単価　、　数量　×　安全単価　）　±　単価補正
	''' </summary>
	Public Class KoujiSekoUchiwakeEntity

		''' <summary>
		''' 通期ID
		''' </summary>
		Friend ReadOnly Property ContractId() As String
			Get
				' Works as in the header entity: the principal is read on every call, and CType
				' throws InvalidCastException unless the current principal is a UserPrincipal.
				Return CType(My.User.CurrentPrincipal, UserPrincipal).ContractId
			End Get
		End Property

		''' <summary>
		''' As in the header, every property is a bare field defaulting to String.Empty or 0, with
		''' no checks.
		''' </summary>
		Private _workKubun As String = String.Empty

		''' <summary>
		''' 作業区分 施工管理A　： "10"
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the WorkKubun as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property WorkKubun() As String
			Set(Value As String)
				_workKubun = Value
			End Set
			Get
				Return _workKubun
			End Get
		End Property

		Private _typeNumber As String = String.Empty
		''' <summary>
		''' タイプナンバー
		''' </summary>
		''' <value>String</value>
		''' <returns>returns a TypeNumber as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TypeNumber() As String
			Set(Value As String)
				_typeNumber = Value
			End Set
			Get
				Return _typeNumber
			End Get
		End Property

		Private _koujiNumber As String = String.Empty
		''' <summary>
		''' 工事番号（各種コードの管理者、発行元等コード）
		''' 工事番号　：　 辞書区分(1) + 辞書番号(2) + 通算(5)
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KoujiNumber as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiNumber() As String
			Set(Value As String)
				_koujiNumber = Value
			End Set
			Get
				Return _koujiNumber
			End Get
		End Property

		''' <summary>
		''' KoujiMeisaiNumber and KoujiMeisaiNumberSubID are Integer, while UchiwakeNumber below is
		''' text.
		''' </summary>
		Private _koujiMeisaiNumber As Integer = 0
		''' <summary>
		''' 工事明細番号　：　
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the KoujiMeisaiNumber as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiMeisaiNumber() As Integer
			Set(Value As Integer)
				_koujiMeisaiNumber = Value
			End Set
			Get
				Return _koujiMeisaiNumber
			End Get
		End Property

		Private _koujiMeisaiNumberSubID As Integer = 0
		''' <summary>
		''' 工事明細サブＩＤ　：
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the KoujiMeisaiNumberSubID as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiMeisaiNumberSubID() As Integer
			Set(Value As Integer)
				_koujiMeisaiNumberSubID = Value
			End Set
			Get
				Return _koujiMeisaiNumberSubID
			End Get
		End Property

		''' <summary>
		''' This number is text, so comparing two values follows string order, and "10" sorts before
		''' "9".
		''' </summary>
		Private _uchiwakeNumber As String = String.Empty
		''' <summary>
		''' 内訳書番号（内訳書内部番号） ((行数)
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the UchiwakeNumber as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property UchiwakeNumber() As String
			Set(Value As String)
				_uchiwakeNumber = Value
			End Set
			Get
				Return _uchiwakeNumber
			End Get
		End Property

		Private _commonCode As String = String.Empty
		''' <summary>
		''' 項目名：　共通コード
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the CommonCode as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property CommonCode() As String
			Set(Value As String)
				_commonCode = Value
			End Set
			Get
				Return _commonCode
			End Get
		End Property

		Private _localCode As String = String.Empty
		''' <summary>
		''' 項目名：　ローカルコード
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the LocalCode as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property LocalCode() As String
			Set(Value As String)
				_localCode = Value
			End Set
			Get
				Return _localCode
			End Get
		End Property

		Private _meisyo As String = String.Empty
		''' <summary>
		''' 名称　：　　項目名：　名称
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Meisyo as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Meisyo() As String
			Set(Value As String)
				_meisyo = Value
			End Set
			Get
				Return _meisyo
			End Get
		End Property

		Private _kikaku As String = String.Empty
		''' <summary>
		''' 規格　：　　項目名：　規格
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Kikaku as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Kikaku() As String
			Set(Value As String)
				_kikaku = Value
			End Set
			Get
				Return _kikaku
			End Get
		End Property

		Private _tekiyo As String = String.Empty
		''' <summary>
		''' 摘要　：　　項目名：　摘要
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Tekiyo as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Tekiyo() As String
			Set(Value As String)
				_tekiyo = Value
			End Set
			Get
				Return _tekiyo
			End Get
		End Property

		Private _suryo As Double = 0.00
		''' <summary>
		''' 数量　：　　項目名：　数量
		''' </summary>
		''' <value>Double</value>
		''' <returns>returns the Suryo as Double value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Suryo() As Double
			Set(Value As Double)
				_suryo = Value
			End Set
			Get
				Return _suryo
			End Get
		End Property

		''' <summary>
		''' UpdateUnitCodeField sets tani_code from the trimmed tani_name using the code master. A
		''' name with no match leaves the imported code unchanged.
		''' </summary>
		Private _taniCode As String = String.Empty
		''' <summary>
		''' 単位コード　：　　項目名：　単位コード
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TaniCode as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TaniCode() As String
			Set(Value As String)
				_taniCode = Value
			End Set
			Get
				Return _taniCode
			End Get
		End Property

		Private _taniName As String = String.Empty
		''' <summary>
		''' 単位名　：　　項目名：　単位名
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TaniName as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TaniName() As String
			Set(Value As String)
				_taniName = Value
			End Set
			Get
				Return _taniName
			End Get
		End Property

		Private _kikaiKouseihi As Double = 0.00
		''' <summary>
		''' 機械構成比　：　　項目名：　機械構成比
		''' ＲＯＵＮＤ（数量 × 機械構成比 ｛1000（千円単位→円単位)， 0）　→　機械費
		''' </summary>
		''' <value>Double</value>
		''' <returns>returns the KikaiKouseihi as Double value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KikaiKouseihi() As Double
			Set(Value As Double)
				_kikaiKouseihi = Value
			End Set
			Get
				Return _kikaiKouseihi
			End Get
		End Property

		Private _roumuKouseihi As Double = 0.00
		''' <summary>
		''' 労務構成比　：　　項目名：　労務構成比
		''' ＲＯＵＮＤ（数量 × 労務構成比 ｛1000（千円単位→円単位)， 0）　→　労務費
		''' </summary>
		''' <value>Double</value>
		''' <returns>returns the RoumuKouseihi as Double value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property RoumuKouseihi() As Double
			Set(Value As Double)
				_roumuKouseihi = Value
			End Set
			Get
				Return _roumuKouseihi
			End Get
		End Property

		Private _zairyoKouseihi As Double = 0.00
		''' <summary>
		''' 材料構成比　：　　項目名：　材料単価
		''' ＲＯＵＮＤ（数量 × 材料構成比 ｛1000（千円単位→円単位)， 0）　→　材料費
		''' </summary>
		''' <value>Double</value>
		''' <returns>returns the ZairyoKouseihi as Double value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ZairyoKouseihi() As Double
			Set(Value As Double)
				_zairyoKouseihi = Value
			End Set
			Get
				Return _zairyoKouseihi
			End Get
		End Property

		Private _shijyoTankaKouseihi As Double = 0.00
		''' <summary>
		''' 市価単価構成比　：　
		''' </summary>
		''' <value>Double</value>
		''' <returns>returns the ShijyoTankaKouseihi as Double value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ShijyoTankaKouseihi() As Double
			Set(Value As Double)
				_shijyoTankaKouseihi = Value
			End Set
			Get
				Return _shijyoTankaKouseihi
			End Get
		End Property

		''' <summary>
		''' The four ratios are Double but this total is Decimal, so their sum has to be converted.
		''' For example, 0.1 + 0.2 as a Double is 0.30000000000000004, and CDec of it gives 0.3
		''' because the conversion keeps 15 significant digits.
		''' </summary>
		Private _hyojunTanka As Decimal = 0D
		''' <summary>
		''' 標準単価　：　　項目名：　標準単価
		''' ｛機械構成比 + 労務構成比 + 材料構成比 + 市価単価構成比｝
		''' </summary>
		''' <value>Decimal</value>
		''' <returns>returns the HyojunTanka as Decimal value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property HyojunTanka() As Decimal
			Set(Value As Decimal)
				_hyojunTanka = Value
			End Set
			Get
				Return _hyojunTanka
			End Get
		End Property

		''' <summary>
		''' The table behind this entity has bikou1 to bikou3. After import,
		''' UpdateBreakdownListDetailToRemarkColumn cuts bikou1 at its first space, moves the part
		''' from 施工 onward into bikou2, and appends the old bikou2 to bikou3.
		''' </summary>
		Private _bikou As String = String.Empty
		''' <summary>
		''' 備考　：　　項目名：　備考　
		'''  施工管理工事時
		'''  備考１　：　内訳明細項目名：　施工管理H,D
		'''  一式工事内訳項目名：　施工管理J
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Bikou as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Bikou() As String
			Set(Value As String)
				_bikou = Value
			End Set
			Get
				Return _bikou
			End Get
		End Property

		Private _marumeCode As String = String.Empty
		''' <summary>
		''' 丸目コード　：　　項目名：　丸目コード
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Marume_Code as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Marume_Code() As String
			Set(Value As String)
				_marumeCode = Value
			End Set
			Get
				Return _marumeCode
			End Get
		End Property

		Private _insertDate As String = String.Empty
		''' <summary>
		''' データ作成日時　：　　項目名：　データ作成日時
		''' </summary>
		''' <value>String</value>
		''' <returns>returns a InsertDate as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property InsertDate() As String
			Set(Value As String)
				_insertDate = Value
			End Set
			Get
				Return _insertDate
			End Get
		End Property

		Private _insertId As String = String.Empty
		''' <summary>
		''' データ作成アカウントID　：　　項目名：　データ作成アカウントID
		''' </summary>
		''' <value>String</value>
		''' <returns>returns a InsertId as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property InsertId() As String
			Set(Value As String)
				_insertId = Value
			End Set
			Get
				Return _insertId
			End Get
		End Property

		Private _updateDate As String = String.Empty
		''' <summary>
		''' データ更新日時　：　　項目名：　データ更新日時
		''' </summary>
		''' <value>String</value>
		''' <returns>returns a UpdateDate as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property UpdateDate() As String
			Set(Value As String)
				_updateDate = Value
			End Set
			Get
				Return _updateDate
			End Get
		End Property

		Private _updateId As String = String.Empty
		''' <summary>
		''' データ更新アカウントID　：　　項目名：　データ更新アカウントID
		''' </summary>
		''' <value>String</value>
		''' <returns>returns a UpdateId as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property UpdateId() As String
			Set(Value As String)
				_updateId = Value
			End Set
			Get
				Return _updateId
			End Get
		End Property

	End Class
End Namespace
