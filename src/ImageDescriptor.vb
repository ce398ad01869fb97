''' <summary>
''' アプリケーションコンフィグクラス(Application Config)
''' </summary>
Public Class ImageDescriptor
    Private _kind As String
    Private _name As String
    Private _arguments As String

    ''' <summary>
    ''' 設定型
    ''' </summary>
    Public Property Kind() As String
        Get
            Return _kind
        End Get
        Set(ByVal value As String)
            _kind = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' 設定関連データ
    ''' </summary>
    Public Property Arguments() As String
        Get
            Return _arguments
        End Get
        Set(ByVal value As String)
            _arguments = value
        End Set
    End Property

    ''' <summary>
    ''' Splits Arguments on commas without trimming and returns the part at index, or "" when index
    ''' is past the end; Arguments must be set before any getter is called.
    ''' </summary>
    Public Function GetArgument(ByVal index As Integer) As String
		Dim args As String = _arguments
		Dim parts() As String = args.Split(",")

		If parts.Count > index Then Return parts(index)
		Return ""
	End Function

	''' <summary>
	''' An empty Arguments gives 0, otherwise the comma-separated part count, so "a.png,32" gives 2.
	''' </summary>
	Public Function GetArgumentCount() As Integer
		Dim args As String = _arguments
		Dim count As Integer = 0
		If args <> "" Then
			Dim parts() As String = args.Split(",")
			count = parts.Count
		End If
		Return count
	End Function

	Public Function GetWidth() As Integer
		'画像では0番目にファイル名が入る、それを除外したデータ長が１になっているはず
		Dim width As Integer = 0

		'設定型がimageのデータの場合のみ
		If Kind.ToLower = "image" Then
			' Part 0 is the file name. With 2 or 3 parts the width is part 1; with 4 or 5 parts it
			' is part 3. The text is converted implicitly to Integer, so non-numeric text throws.
			Select Case GetArgumentCount()
				Case 2, 3 : width = GetArgument(1)
				Case 4, 5 : width = GetArgument(3)
			End Select
		End If

		Return width
	End Function

	Public Function GetHeight() As Integer
		'画像では0番目にファイル名が入る、それを除外したデータ長が２になっているはず
		Dim height As Integer = 0

		'設定型がimageのデータの場合のみ
		If Kind.ToLower = "image" Then
			' With 2 parts the height reuses part 1, so the image is square. "f,32,48" gives width
			' 32 and height 48, and "f,1,2,64,48" gives width 64 and height 48.
			Select Case GetArgumentCount()
				Case 2 : height = GetArgument(1)
				Case 3 : height = GetArgument(2)
				Case 4 : height = GetArgument(3)
				Case 5 : height = GetArgument(4)
			End Select
		End If

		Return height
	End Function

	Public Function GetOffsetX() As Integer
		'っぎはグリッドデータ
		Dim offset As Integer = 0

		'設定型がimageのデータの場合のみ
		If Kind.ToLower = "image" Then
			' Offsets exist only in the 4- and 5-part layouts, at parts 1 and 2; every other count
			' yields 0.
			Select Case GetArgumentCount()
				Case 4 : offset = GetArgument(1)
				Case 5 : offset = GetArgument(1)
			End Select
		End If

		Return offset
	End Function

	Public Function GetOffsetY() As Integer
		'っぎはグリッドデータ
		Dim offset As Integer = 0

		'設定型がimageのデータの場合のみ
		If Kind.ToLower = "image" Then
			Select Case GetArgumentCount()
				Case 4 : offset = GetArgument(2)
				Case 5 : offset = GetArgument(2)
			End Select
		End If

		Return offset
	End Function

End Class
