Imports Robin.Common.Security

Namespace Entities

	''' <summary>
	''' wk_kj_kouji_h 工事情報.
	'''  通算　：　1から始まる通し番号
	'''  工事番号　： 辞書区分(1) + 辞書番号(2) + 通算(5)
	'''  工事名　：
	'''  工事箇所　：
	'''  発注　：
	'''  工期　：
	'''  工種　：  01　土工
	'''  経費率　：
	'''  地区補正　：
	'''  イメージアップ　：
	'''  時期補正　：
	'''  高さ　：
	'''  外囲補正　：
	'''  前払　：
	'''  保証金　：
	'''  工事区分　：  01　大型　02　小型
	'''  地区コード　：
	'''  地区名　：
	'''  単価適用年月日　：
	'''  単価適用変更年月日　：
	'''  消費税　：
	'''  共仮消費税率　：
	'''  イメージアップ　：
	'''  現リース　：
	'''  運賃　：
	'''  工事価格　：   合計　工事価格　＝　工事直接工事費　＋　消費税　＋　共通仮設費　＋　現場管理費　＋　一般管理費
	'''                 工事直接工事費　＝　設計（数量　×　材料単価　、数量　×　労務単価　、数量　×　安全率）　±　単価補正
	''' </summary>
	Public Class KoujiHEntity

		''' <summary>
		''' 通期ID
		''' </summary>
		Friend ReadOnly Property ContractId() As String
			Get
				' The principal is read on every call, not stored. CType throws
				' InvalidCastException when the current principal is not a UserPrincipal, so this
				' getter works only after a UserPrincipal has been set.
				Return CType(My.User.CurrentPrincipal, UserPrincipal).ContractId
			End Get
		End Property

		''' <summary>
		''' Every property here is a bare field with no checks. Strings start as String.Empty and
		''' numbers as 0, so an unset value looks the same as an empty imported one.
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

		''' <summary>
		''' By the layout above, the number is 1 + 2 + 5 = 8 characters, for example 10100001.
		''' Nothing here checks the length. The common code built after import keeps only 15
		''' characters, so a longer number leaves less room for the unit-price code.
		''' </summary>
		Private _koujiNumber As String = String.Empty
		''' <summary>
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

		Private _koujiName As String = String.Empty
		''' <summary>
		''' 工事名　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KoujiName as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiName() As String
			Set(Value As String)
				_koujiName = Value
			End Set
			Get
				Return _koujiName
			End Get
		End Property

		Private _koujiBasyo As String = String.Empty
		''' <summary>
		''' 工事箇所　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KoujiBasyo as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiBasyo() As String
			Set(Value As String)
				_koujiBasyo = Value
			End Set
			Get
				Return _koujiBasyo
			End Get
		End Property

		Private _hatyu As String = String.Empty
		''' <summary>
		''' 発注　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Hatyu as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Hatyu() As String
			Set(Value As String)
				_hatyu = Value
			End Set
			Get
				Return _hatyu
			End Get
		End Property

		Private _kurai As String = String.Empty
		''' <summary>
		''' クライアント　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Kurai as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Kurai() As String
			Set(Value As String)
				_kurai = Value
			End Set
			Get
				Return _kurai
			End Get
		End Property

		Private _kousyu As String = String.Empty
		''' <summary>
		''' 工種　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Kousyu as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Kousyu() As String
			Set(Value As String)
				_kousyu = Value
			End Set
			Get
				Return _kousyu
			End Get
		End Property

		''' <summary>
		''' This is an Integer, so a fractional rate such as 12.5 cannot be held. A conversion with
		''' CInt rounds half to even, so 12.5 becomes 12.
		''' </summary>
		Private _keihiRitsu As Integer = 0
		''' <summary>
		''' 経費率　：
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the KeihiRitsu as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KeihiRitsu() As Integer
			Set(Value As Integer)
				_keihiRitsu = Value
			End Set
			Get
				Return _keihiRitsu
			End Get
		End Property

		''' <summary>
		''' Correction values are kept as text exactly as imported. Nothing here parses them, unlike
		''' the Integer rates.
		''' </summary>
		Private _tikuHosei As String = String.Empty
		''' <summary>
		''' 地区補正　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TikuHosei as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TikuHosei() As String
			Set(Value As String)
				_tikuHosei = Value
			End Set
			Get
				Return _tikuHosei
			End Get
		End Property

		Private _imageUp As String = String.Empty
		''' <summary>
		''' イメージアップ　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the ImageUp as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ImageUp() As String
			Set(Value As String)
				_imageUp = Value
			End Set
			Get
				Return _imageUp
			End Get
		End Property

		Private _jikiHosei As Integer = 0
		''' <summary>
		''' 時期補正　：　補正係数　
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the JikiHosei as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property JikiHosei() As Integer
			Set(Value As Integer)
				_jikiHosei = Value
			End Set
			Get
				Return _jikiHosei
			End Get
		End Property

		Private _takasa As Integer = 0
		''' <summary>
		''' 高さ　：
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the Takasa as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Takasa() As Integer
			Set(Value As Integer)
				_takasa = Value
			End Set
			Get
				Return _takasa
			End Get
		End Property

		Private _kaijyoHosei As String = String.Empty
		''' <summary>
		''' 外囲補正　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KaijyoHosei as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KaijyoHosei() As String
			Set(Value As String)
				_kaijyoHosei = Value
			End Set
			Get
				Return _kaijyoHosei
			End Get
		End Property

		Private _maebarai As Integer = 0
		''' <summary>
		''' 前払　：
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the Maebarai as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Maebarai() As Integer
			Set(Value As Integer)
				_maebarai = Value
			End Set
			Get
				Return _maebarai
			End Get
		End Property

		''' <summary>
		''' 前払金支出割合（Maebarai に設定する値、％）
		''' </summary>
		Public Enum KoujiHMaebarai
			''' <summary>前払なし</summary>
			No = 0
			''' <summary>10％</summary>
			S10 = 10
			''' <summary>20％</summary>
			S20 = 20
			''' <summary>30％</summary>
			S30 = 30
			''' <summary>40％</summary>
			S40 = 40
		End Enum

		Private _hosyou As Integer = 0
		''' <summary>
		''' 保証金　：
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the Hosyou as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Hosyou() As Integer
			Set(Value As Integer)
				_hosyou = Value
			End Set
			Get
				Return _hosyou
			End Get
		End Property

		Private _koujiKubun As String = String.Empty
		''' <summary>
		''' 工事区分　：　 "01":大型、"02":小型
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KoujiKubun as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiKubun() As String
			Set(Value As String)
				_koujiKubun = Value
			End Set
			Get
				Return _koujiKubun
			End Get
		End Property

		''' <summary>
		''' String.Empty is the unresolved state. The area lookup after import picks only header
		''' rows whose tiku_code is NULL or empty and fills them from ma_area.
		''' </summary>
		Private _tikuCode As String = String.Empty
		''' <summary>
		''' 地区コード　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TikuCode as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TikuCode() As String
			Set(Value As String)
				_tikuCode = Value
			End Set
			Get
				Return _tikuCode
			End Get
		End Property

		''' <summary>
		''' The area lookup matches this name against the ma_area names of one prefecture, either
		''' exactly (ignoring ・ and outer spaces) or as a prefix. Its spelling decides whether a
		''' code is found.
		''' </summary>
		Private _tikuName As String = String.Empty
		''' <summary>
		'''地区名　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TikuName as String value </returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TikuName() As String
			Set(Value As String)
				_tikuName = Value
			End Set
			Get
				Return _tikuName
			End Get
		End Property

		''' <summary>
		''' Area periods are compared with this value as stored. An area applies only when its start
		''' is on or before this date and its end is on or after it.
		''' </summary>
		Private _tanTekYmd As String = String.Empty
		''' <summary>
		''' 単価適用年月日　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TanTekYmd as String value </returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TanTekYmd() As String
			Set(Value As String)
				_tanTekYmd = Value
			End Set
			Get
				Return _tanTekYmd
			End Get
		End Property

		''' <summary>
		''' Only TanTekYmd takes part in the area lookup; this change date does not.
		''' </summary>
		Private _tanTekYmd2 As String = String.Empty
		''' <summary>
		''' 単価適用変更年月日　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the TanTekYmd2 as String value </returns>
		''' <remarks>property for the database field</remarks>
		Friend Property TanTekYmd2() As String
			Set(Value As String)
				_tanTekYmd2 = Value
			End Set
			Get
				Return _tanTekYmd2
			End Get
		End Property

		Private _sakusei As String = String.Empty
		''' <summary>
		''' 作成　：　
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the Sakusei as String value </returns>
		''' <remarks>property for the database field</remarks>
		Friend Property Sakusei() As String
			Set(Value As String)
				_sakusei = Value
			End Set
			Get
				Return _sakusei
			End Get
		End Property

		''' <summary>
		''' This is an Integer, so the tax rate is a whole number such as 10. A rate like 8.5 cannot
		''' be stored.
		''' </summary>
		Private _shohiZei As Integer = 0
		''' <summary>
		''' 消費税　：　消費税率
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the ShohiZei as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ShohiZei() As Integer
			Set(Value As Integer)
				_shohiZei = Value
			End Set
			Get
				Return _shohiZei
			End Get
		End Property

		Private _kyoHosei As String = String.Empty
		''' <summary>
		''' 共供　：・共仮消費税率
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KyoHosei as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KyoHosei() As String
			Set(Value As String)
				_kyoHosei = Value
			End Set
			Get
				Return _kyoHosei
			End Get
		End Property

		Private _imageHosei As String = String.Empty
		''' <summary>
		''' イメージアップ　：・現リース
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the ImageHosei as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ImageHosei() As String
			Set(Value As String)
				_imageHosei = Value
			End Set
			Get
				Return _imageHosei
			End Get
		End Property

		Private _genHosei As String = String.Empty
		''' <summary>
		''' 現場管理　：・　補正係数
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the GenHosei as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property GenHosei() As String
			Set(Value As String)
				_genHosei = Value
			End Set
			Get
				Return _genHosei
			End Get
		End Property

		Private _ipnHosei As String = String.Empty
		''' <summary>
		''' 一般管理　：　補正係数
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the IpnHosei as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property IpnHosei() As String
			Set(Value As String)
				_ipnHosei = Value
			End Set
			Get
				Return _ipnHosei
			End Get
		End Property

		''' <summary>
		''' The price is text, while YoteiKingaku1 and RakusatuKingaku1 are Integer. Nothing here
		''' converts between them.
		''' </summary>
		Private _koujiKakaku As String = String.Empty
		''' <summary>
		''' 工事価格　：
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KoujiKakaku as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiKakaku() As String
			Set(Value As String)
				_koujiKakaku = Value
			End Set
			Get
				Return _koujiKakaku
			End Get
		End Property

		''' <summary>
		''' The properties ending in 2 repeat KyoHosei, ImageHosei, GenHosei, IpnHosei and
		''' KoujiKakaku as a second set. Each pair is independent, and setting one never changes the
		''' other.
		''' </summary>
		Private _kyoHosei2 As String = String.Empty
		''' <summary>
		''' 共供　：・共仮消費税率
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KyoHosei2 as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KyoHosei2() As String
			Set(Value As String)
				_kyoHosei2 = Value
			End Set
			Get
				Return _kyoHosei2
			End Get
		End Property

		Private _imageHosei2 As String = String.Empty
		''' <summary>
		''' イメージアップ　：・現リース
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the ImageHosei2 as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ImageHosei2() As String
			Set(Value As String)
				_imageHosei2 = Value
			End Set
			Get
				Return _imageHosei2
			End Get
		End Property

		Private _genHosei2 As String = String.Empty
		''' <summary>
		''' 現場管理　：・　補正係数
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the GenHosei2 as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property GenHosei2() As String
			Set(Value As String)
				_genHosei2 = Value
			End Set
			Get
				Return _genHosei2
			End Get
		End Property

		Private _ipnHosei2 As String = String.Empty
		''' <summary>
		''' 一般管理　：　補正係数
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the IpnHosei2 as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property IpnHosei2() As String
			Set(Value As String)
				_ipnHosei2 = Value
			End Set
			Get
				Return _ipnHosei2
			End Get
		End Property

		Private _koujiKakaku2 As String = String.Empty
		''' <summary>
		''' 工事価格　：　
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the KoujiKakaku2 as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property KoujiKakaku2() As String
			Set(Value As String)
				_koujiKakaku2 = Value
			End Set
			Get
				Return _koujiKakaku2
			End Get
		End Property

		Private _hotsummerRateFirst As String = String.Empty
		''' <summary>
		''' 変更時猛暑率　（単価適用日）
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the HotsummerRateFirst as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property HotsummerRateFirst() As String
			Set(Value As String)
				_hotsummerRateFirst = Value
			End Set
			Get
				Return _hotsummerRateFirst
			End Get
		End Property

		Private _hotsummerRateChange As String = String.Empty
		''' <summary>
		''' 変更時猛暑率　（変更時）
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the HotsummerRateChange as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property HotsummerRateChange() As String
			Set(Value As String)
				_hotsummerRateChange = Value
			End Set
			Get
				Return _hotsummerRateChange
			End Get
		End Property

		''' <summary>
		''' An Integer holds at most 2,147,483,647, so a larger amount cannot be stored. Converting
		''' a larger value into it throws OverflowException.
		''' </summary>
		Private _yoteiKingaku1 As Integer = 0
		''' <summary>
		''' 予定価格　：　合計　工事価格
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the YoteiKingaku1 as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property YoteiKingaku1() As Integer
			Set(Value As Integer)
				_yoteiKingaku1 = Value
			End Set
			Get
				Return _yoteiKingaku1
			End Get
		End Property

		''' <summary>
		''' The same Integer limit of 2,147,483,647 applies here as for YoteiKingaku1.
		''' </summary>
		Private _rakusatuKingaku1 As Integer = 0
		''' <summary>
		''' 落札価格　：　合計　工事価格
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the RakusatuKingaku1 as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property RakusatuKingaku1() As Integer
			Set(Value As Integer)
				_rakusatuKingaku1 = Value
			End Set
			Get
				Return _rakusatuKingaku1
			End Get
		End Property

		Private _bikou As String = String.Empty
		''' <summary>
		''' 備考　：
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

		Private _shukyuFlag As String = String.Empty
		''' <summary>
		''' 集約フラグ　：　
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the ShukyuFlag as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ShukyuFlag() As String
			Set(Value As String)
				_shukyuFlag = Value
			End Set
			Get
				Return _shukyuFlag
			End Get
		End Property

		Private _shukyuFlag2 As String = String.Empty
		''' <summary>
		''' 集約フラグ　：　
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the ShukyuFlag2 as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ShukyuFlag2() As String
			Set(Value As String)
				_shukyuFlag2 = Value
			End Set
			Get
				Return _shukyuFlag2
			End Get
		End Property

		''' <summary>
		''' The three year values are Integer, and 0 is both their default and what an unset year
		''' reads as.
		''' </summary>
		Private _productivityYears As Integer = 0
		''' <summary>
		''' 生産性年度　：　
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the ProductivityYears as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property ProductivityYears() As Integer
			Set(Value As Integer)
				_productivityYears = Value
			End Set
			Get
				Return _productivityYears
			End Get
		End Property

		Private _costsYears As Integer = 0
		''' <summary>
		''' 物価年度　：　
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the CostsYears as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property CostsYears() As Integer
			Set(Value As Integer)
				_costsYears = Value
			End Set
			Get
				Return _costsYears
			End Get
		End Property

		Private _machineYears As Integer = 0
		''' <summary>
		''' 機械賃料単価年度　：　
		''' </summary>
		''' <value>Integer</value>
		''' <returns>returns the MachineYears as Integer value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property MachineYears() As Integer
			Set(Value As Integer)
				_machineYears = Value
			End Set
			Get
				Return _machineYears
			End Get
		End Property

		''' <summary>
		''' FillAreaCode binds a prefecture code as its only parameter and searches ma_area within
		''' that one prefecture.
		''' </summary>
		Private _prefecturesCode As String = String.Empty
		''' <summary>
		''' 都道府県コード
		''' </summary>
		''' <value>String</value>
		''' <returns>returns a PrefecturesCode as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property PrefecturesCode() As String
			Set(Value As String)
				_prefecturesCode = Value
			End Set
			Get
				Return _prefecturesCode
			End Get
		End Property

		''' <summary>
		''' Dates and account IDs are text, and no format is enforced here.
		''' </summary>
		Private _insertDate As String = String.Empty
		''' <summary>
		''' データ作成日時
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
		''' データ作成アカウントID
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
		''' データ更新日時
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
		''' データ更新アカウントID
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

		Private _ictflagFirst As String = String.Empty
		''' <summary>
		''' ＩＣＴ活用(変更契約時)
		'''  0x0501
		'''  空　　単価採用比率１００以下
		'''  00　　土木施工管理
		'''  017008　　ICT土工
		'''  Switchを使用し、0から1へ変換
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the IctFlagFirst as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property IctFlagFirst() As String
			Set(Value As String)
				_ictflagFirst = Value
			End Set
			Get
				Return _ictflagFirst
			End Get
		End Property

		Private _ictflagChange As String = String.Empty
		''' <summary>
		''' ＩＣＴ活用(変更時)
		'''  0x0501
		'''  空　　単価採用比率１００以下
		'''  00　　土木施工管理
		'''  017008　　ICT土工
		'''  Switchを使用し、0から1へ変換
		''' </summary>
		''' <value>String</value>
		''' <returns>returns the IctFlagChange as String value</returns>
		''' <remarks>property for the database field</remarks>
		Friend Property IctFlagChange() As String
			Set(Value As String)
				_ictflagChange = Value
			End Set
			Get
				Return _ictflagChange
			End Get
		End Property

	End Class
End Namespace
