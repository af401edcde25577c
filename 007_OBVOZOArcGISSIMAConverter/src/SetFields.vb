' Builds the attribute-field lists for ArcGIS geodatabase tables. Each public sub takes an
' IFieldsEdit collection supplied by the caller and appends a fixed series of fields to it, in a
' fixed order. Every field goes through the same steps: a fresh Field object is created, accessed
' through IFieldEdit to set its size, name and type, then passed to AddField. The subs share no
' state and do not call one another, so they can run in any order. Each one appends to whatever
' the collection already holds, and every field it creates is an Integer, SmallInteger, Double or
' String attribute; no ObjectID or geometry field is added.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase

Public Module SetFields

	''' <summary>
	''' Appends six fields: integer PNTNO (precision 5), a 20-character string PNTNAME, then four
	''' doubles X, Y, Z and GEOIDHGT, each with precision 20 and scale 10. If pFieldsEdit is
	''' Nothing, the first AddField throws NullReferenceException, after the first Field has already
	''' been built.
	''' </summary>
	Public Sub SetFields_A01(ByVal pFieldsEdit As IFieldsEdit)
		' Each field starts as a new Field with default settings. Only the properties set in the
		' With block below change from those defaults.
		Dim pField As IField = New Field
		' Assigning an IField reference to an IFieldEdit variable is a narrowing interface
		' conversion. It compiles only while Option Strict is off (the file sets only Option
		' Explicit), and at run time it succeeds because the Field class also implements
		' IFieldEdit.
		Dim pFieldEdit As IFieldEdit = pField
		'PNTNO
		With pFieldEdit
			' On an integer field, Precision caps the digit count where the data source honours
			' it. A value of 5 allows magnitudes up to 99999, although esriFieldTypeInteger itself
			' is stored as a 32-bit integer.
			.Precision = 5
			.Name = "PNTNO"
			' Type is set last in every With block. No block sets IsNullable, DefaultValue or
			' AliasName, so those keep the Field defaults in every set.
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		' AddField appends, so field positions follow the call order. PNTNO takes the next index
		' after any fields already in the collection, and code that reads these fields by index
		' depends on this sequence.
		pFieldsEdit.AddField(pField)

		' A new Field is created for each column instead of editing the previous object, which has
		' already been passed to AddField.
		pField = New Field
		pFieldEdit = pField
		'PNTNAME
		With pFieldEdit
			' String fields use Length, counted in characters, instead of Precision. Every string
			' column in this module is 20 characters wide except CHIBAN (115) and SOKKINAME (40).
			.Length = 20
			.Name = "PNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'X
		With pFieldEdit
			' Precision 20 with scale 10 means 20 digits in total, 10 of them after the decimal
			' point and 10 before it. For example, 1234567890.0123456789 fits, while 12345678901.5
			' does not where the data source enforces precision.
			.Precision = 20
			.Scale = 10
			.Name = "X"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'Y
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "Y"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'Z
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "Z"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'GEOIDHGT
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "GEOIDHGT"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends five fields: PNTNO and PNTNAME sized as in SetFields_A01, then doubles DISTANCE and
	''' WIDTH (20/10), and finally integer DFNO with precision 5.
	''' </summary>
	Public Sub SetFields_B01(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'PNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "PNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "PNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'WIDTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "WIDTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DFNO
		With pFieldEdit
			.Precision = 5
			.Name = "DFNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Shares its first four fields with SetFields_B01 but replaces DFNO with the pair PNTNOB01
	''' (integer, precision 5) and PNTNAMEB01 (20-character string), giving six fields.
	''' </summary>
	Public Sub SetFields_B04(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'PNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "PNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "PNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'WIDTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "WIDTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PNTNOB01
		With pFieldEdit
			.Precision = 5
			' PNTNOB01 repeats the PNTNO definition and PNTNAMEB01 repeats PNTNAME, so values
			' copied between the two pairs keep the same widths.
			.Name = "PNTNOB01"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PNTNAMEB01
		With pFieldEdit
			.Length = 20
			.Name = "PNTNAMEB01"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends four fields. Unlike the point sets, it begins with SmallInteger KUBUN rather than a
	''' point number, followed by double RADIUS and then integers FRMPNTNO and TOPNTNO, both with
	''' precision 5.
	''' </summary>
	Public Sub SetFields_C01(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'KUBUN
		With pFieldEdit
			' SmallInteger is stored as a 16-bit integer. Precision 1 limits it to one digit, 0 to
			' 9 in magnitude, where the data source enforces precision.
			.Precision = 1
			.Name = "KUBUN"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'RADIUS
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "RADIUS"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'FRMPNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "FRMPNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TOPNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "TOPNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' The smallest all-double set: LENGTH and ANGLE, both with precision 20 and scale 10, and no
	''' identifier field.
	''' </summary>
	Public Sub SetFields_C03(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'LENGTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "LENGTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ANGLE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "ANGLE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' Appends only the PNTNO/PNTNAME pair that opens SetFields_A01, SetFields_B01 and
	''' SetFields_B04, with the same sizes.
	''' </summary>
	Public Sub SetFields_C04(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'PNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "PNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "PNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' Appends three fields: integer KAKUCHINO (precision 5), string CHIBAN, and SmallInteger TYPE
	''' (precision 1).
	''' </summary>
	Public Sub SetFields_D00(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'KAKUCHINO
		With pFieldEdit
			.Precision = 5
			.Name = "KAKUCHINO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'CHIBAN
		With pFieldEdit
			' CHIBAN is the widest column in the module at 115 characters. Longer text does not
			' fit the field.
			.Length = 115
			.Name = "CHIBAN"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TYPE
		With pFieldEdit
			.Precision = 1
			.Name = "TYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends eleven fields. First come three number/name pairs, APNTNO/APNTNAME, BPNTNO/BPNTNAME
	''' and CPNTNO/CPNTNAME, sized like PNTNO and PNTNAME. Then come five doubles, ABLENGTH,
	''' BCLENGTH, CALENGTH, BASE and HEIGHT, each 20/10.
	''' </summary>
	Public Sub SetFields_E01(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'APNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "APNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'APNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "APNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'BPNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "BPNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'BPNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "BPNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'CPNTNO
		With pFieldEdit
			.Precision = 5
			.Name = "CPNTNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'CPNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "CPNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		' The three length columns are named for the point pairs taken in turn (A-B, B-C, C-A) and
		' are added in that order, so they always sit directly after CPNTNAME.
		pField = New Field
		pFieldEdit = pField
		'ABLENGTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "ABLENGTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'BCLENGTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "BCLENGTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'CALENGTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "CALENGTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'BASE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "BASE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'HEIGHT
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "HEIGHT"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends seven fields: integers ROSENNO and GROUPNO (precision 5), 20-character ROSENNAME,
	''' SmallInteger TYPE, then doubles DISTANCE, STAPITCH and MIDPITCH (20/10).
	''' </summary>
	Public Sub SetFields_F00(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'ROSENNO
		With pFieldEdit
			.Precision = 5
			.Name = "ROSENNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'GROUPNO
		With pFieldEdit
			.Precision = 5
			.Name = "GROUPNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNAME
		With pFieldEdit
			.Length = 20
			.Name = "ROSENNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TYPE
		With pFieldEdit
			.Precision = 1
			.Name = "TYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		' DISTANCE, STAPITCH and MIDPITCH are the same three doubles, in the same order and with
		' the same sizes, that make up SetFields_J03.
		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'STAPITCH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "STAPITCH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'MIDPITCH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "MIDPITCH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' Appends seven fields: PNTNAME, doubles DISTANCE, GROUNDHGT and PILEHEAD, SmallInteger TYPE,
	''' then ROSENNO and ROSENNAME. Unlike the A and B sets, it has no PNTNO.
	''' </summary>
	Public Sub SetFields_H01(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'PNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "PNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'GROUNDHGT
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "GROUNDHGT"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PILEHEAD
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "PILEHEAD"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TYPE
		With pFieldEdit
			.Precision = 1
			.Name = "TYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNO
		With pFieldEdit
			.Precision = 5
			.Name = "ROSENNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNAME
		With pFieldEdit
			.Length = 20
			.Name = "ROSENNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Follows the SetFields_H01 layout, with XSECTNAME in place of PNTNAME and no TYPE column, for
	''' six fields in all.
	''' </summary>
	Public Sub SetFields_I01(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'XSECTNAME
		With pFieldEdit
			.Length = 20
			.Name = "XSECTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'GROUNDHGT
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "GROUNDHGT"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PILEHEAD
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "PILEHEAD"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNO
		With pFieldEdit
			.Precision = 5
			.Name = "ROSENNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNAME
		With pFieldEdit
			.Length = 20
			.Name = "ROSENNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Five fields in the SetFields_H01 order, without PILEHEAD and TYPE.
	''' </summary>
	Public Sub SetFields_I02(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'PNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "PNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'GROUNDHGT
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "GROUNDHGT"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNO
		With pFieldEdit
			.Precision = 5
			.Name = "ROSENNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNAME
		With pFieldEdit
			.Length = 20
			.Name = "ROSENNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends only ROSENNO and ROSENNAME, the pair that ends SetFields_H01, SetFields_I01 and
	''' SetFields_I02, with the same sizes.
	''' </summary>
	Public Sub SetFields_J00(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'ROSENNO
		With pFieldEdit
			.Precision = 5
			.Name = "ROSENNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'ROSENNAME
		With pFieldEdit
			.Length = 20
			.Name = "ROSENNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' Appends SmallInteger VERT (precision 1), then four strings: SOKKINAME at 40 characters, and
	''' EQUIPNO, OBSERVER and DATE at 20 each.
	''' </summary>
	Public Sub SetFields_J01(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'VERT
		With pFieldEdit
			.Precision = 1
			.Name = "VERT"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'SOKKINAME
		With pFieldEdit
			.Length = 40
			.Name = "SOKKINAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'EQUIPNO
		With pFieldEdit
			.Length = 20
			.Name = "EQUIPNO"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'OBSERVER
		With pFieldEdit
			.Length = 20
			.Name = "OBSERVER"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DATE
		With pFieldEdit
			' DATE is a 20-character text field, not a date-typed field. Values are stored as the
			' text given, and they sort and compare as strings.
			.Length = 20
			.Name = "DATE"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

	End Sub


	''' <summary>
	''' Appends five fields: SmallIntegers WEATHER and WIND, doubles TEMP and PRESSURE, and
	''' SmallInteger PRESSUNIT, each SmallInteger with precision 1.
	''' </summary>
	Public Sub SetFields_J02(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'WEATHER
		With pFieldEdit
			.Precision = 1
			.Name = "WEATHER"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'WIND
		With pFieldEdit
			.Precision = 1
			.Name = "WIND"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TEMP
		With pFieldEdit
			' TEMP and PRESSURE are the only doubles in the module narrower than 20/10. Precision
			' 10 with scale 5 leaves five digits on each side of the point, so 12345.67890 fits
			' but 123456.0 does not where precision is enforced.
			.Precision = 10
			.Scale = 5
			.Name = "TEMP"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PRESSURE
		With pFieldEdit
			.Precision = 10
			.Scale = 5
			.Name = "PRESSURE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PRESSUNIT
		With pFieldEdit
			.Precision = 1
			.Name = "PRESSUNIT"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends DISTANCE, STAPITCH and MIDPITCH (each 20/10), the same trailing triple as
	''' SetFields_F00 but without its identifier, name and TYPE fields.
	''' </summary>
	Public Sub SetFields_J03(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'STAPITCH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "STAPITCH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'MIDPITCH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "MIDPITCH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' Appends seven fields: integer KUKANNO, SmallIntegers TYPE and METHOD, then a from pair and a
	''' to pair. Each pair is a 20-character name followed by a 20/10 double: FRMPNTNAME and
	''' FRMPNTELV, then TOPNTNAME and TOPNTELV.
	''' </summary>
	Public Sub SetFields_J04(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'KUKANNO
		With pFieldEdit
			' KUKANNO uses precision 9, the widest integer here. It allows values up to 999999999,
			' which still fits the 32-bit range of esriFieldTypeInteger (maximum 2147483647).
			.Precision = 9
			.Name = "KUKANNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TYPE
		With pFieldEdit
			.Precision = 1
			.Name = "TYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'METHOD
		With pFieldEdit
			.Precision = 1
			.Name = "METHOD"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'FRMPNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "FRMPNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'FRMPNTELV
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "FRMPNTELV"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TOPNTNAME
		With pFieldEdit
			.Length = 20
			.Name = "TOPNTNAME"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TOPNTELV
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "TOPNTELV"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)
	End Sub

	''' <summary>
	''' Appends eight fields: MEASURETYP, SURVEYPNT, DISTANCE, SOKUTEIVAL, PILELENGTH and REMARKS,
	''' then the KUKANNO and TYPE pair that opens SetFields_J04, with the same sizes.
	''' </summary>
	Public Sub SetFields_J07(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'MEASURETYP
		With pFieldEdit
			' Precision 2 on this SmallInteger allows two digits, 0 to 99 in magnitude, where
			' enforced. The column is named MEASURETYP here but MEASURETYPE in SetFields_J08, so
			' any lookup by name must use each set's own spelling.
			.Precision = 2
			.Name = "MEASURETYP"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'SURVEYPNT
		With pFieldEdit
			.Length = 20
			.Name = "SURVEYPNT"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'SOKUTEIVAL
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "SOKUTEIVAL"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PILELENGTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "PILELENGTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'REMARKS
		With pFieldEdit
			.Length = 20
			.Name = "REMARKS"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'KUKANNO
		With pFieldEdit
			.Precision = 9
			.Name = "KUKANNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TYPE
		With pFieldEdit
			.Precision = 1
			.Name = "TYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

	End Sub

	''' <summary>
	''' Appends eleven fields with the same head and tail as SetFields_J07. In place of SOKUTEIVAL
	''' it has four doubles: MOKUHYOHGT, HORIZANGLE, VERTANGLE and SKEWDIST, each 20/10.
	''' </summary>
	Public Sub SetFields_J08(ByVal pFieldsEdit As IFieldsEdit)
		Dim pField As IField = New Field
		Dim pFieldEdit As IFieldEdit = pField
		'MEASURETYPE
		With pFieldEdit
			.Precision = 2
			.Name = "MEASURETYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'SURVEYPNT
		With pFieldEdit
			.Length = 20
			.Name = "SURVEYPNT"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'DISTANCE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "DISTANCE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'MOKUHYOHGT
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "MOKUHYOHGT"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'HORIZANGLE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "HORIZANGLE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'VERTANGLE
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "VERTANGLE"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'SKEWDIST
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "SKEWDIST"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'PILELENGTH
		With pFieldEdit
			.Precision = 20
			.Scale = 10
			.Name = "PILELENGTH"
			.Type = esriFieldType.esriFieldTypeDouble
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'REMARKS
		With pFieldEdit
			' REMARKS is limited to 20 characters in both SetFields_J07 and SetFields_J08, the
			' same width as the name columns.
			.Length = 20
			.Name = "REMARKS"
			.Type = esriFieldType.esriFieldTypeString
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'KUKANNO
		With pFieldEdit
			.Precision = 9
			.Name = "KUKANNO"
			.Type = esriFieldType.esriFieldTypeInteger
		End With
		pFieldsEdit.AddField(pField)

		pField = New Field
		pFieldEdit = pField
		'TYPE
		With pFieldEdit
			.Precision = 1
			.Name = "TYPE"
			.Type = esriFieldType.esriFieldTypeSmallInteger
		End With
		pFieldsEdit.AddField(pField)

	End Sub

End Module
