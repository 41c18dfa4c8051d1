' Turns a WPF TextBox into a validating input field whose DataType property picks one of several
' rule sets: byte length and allowed or forbidden characters for text, or number, date, time and
' date-time parsing with optional limits. Validation runs only when focus is lost. A passing value
' is rewritten in FormatString and the background gets LostFocusColor; a failing one gets
' ErrorColor and raises OnError with the message. On focus the background becomes GotFocusColor,
' numeric commas are removed, the text is left-aligned and all text is selected for editing.
' Setting DataType also sets the alignment and, when FormatString is blank, a default format.
Imports System
Imports System.Text
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class wpfTextBox
    Inherits TextBox

    ' DataType プロパティ用 ENUM 定義
    Public Enum DataTypeMember
        ''' <summary>
        ''' Only Text uses MaxByte, WhiteList and BlackList; the other members ignore them.
        ''' </summary>
        Text
        Numeric
        [Date]
        Time
        DateTime
    End Enum

    ' 入力チェックエラーイベントハンドラ定義
    Public Delegate Sub OnErrorEventHandler(ByVal ErrorMessage As String)
    ' 入力チェックエラーイベント定義
    Public Event OnError As OnErrorEventHandler

    ' エラーメッセージ(ReadOnlyプロパティ)
    Private _ErrorMessage As String = ""
    ' 入力許容文字列
    Private _WhiteList As String = ""
    ' 入力拒否文字列
    Private _BlackList As String = ""
    ' データタイプ
    Private _DataType As DataTypeMember = DataTypeMember.Text
    ' 表示書式
    Private _FormatString As String = ""
    ' 最大バイト数
    Private _MaxByte As Integer = 0
    ' 最大値
    Private _MaxValue As Double = 0
    ' 最小値
    Private _MinValue As Double = 0
    ' 最大日時
    Private _MaxDate As Date = Nothing
    ' 最小日時
    Private _MinDate As Date = Nothing
    ' デフォルト色(GotFocus)
    Private _GotFocusColor As Brush = Brushes.Yellow
    ' デフォルト色(LostFocus)
    Private _LostFocusColor As Brush = Brushes.White
    ' デフォルト色(入力エラー時)
    Private _ErrorColor As Brush = Brushes.LightPink

    ''' <summary>
    ''' When non-empty, every character of Text must appear in this string, and BlackList is then
    ''' not consulted at all.
    ''' </summary>
    Public Property WhiteList() As String
        Get
            Return _WhiteList
        End Get
        Set(value As String)
            _WhiteList = value
        End Set
    End Property


    ''' <summary>
    ''' Used only when WhiteList is empty; validation fails if any single character of this string
    ''' appears anywhere in Text.
    ''' </summary>
    Public Property BlackList() As String
        Get
            Return _BlackList
        End Get
        Set(value As String)
            _BlackList = value
        End Set
    End Property


    Public Property DataType() As DataTypeMember
        Get
            Return _DataType
        End Get
        Set(value As DataTypeMember)
            ' Setting DataType has the side effect of changing TextAlignment through
            ' mfnc_blnSetAlign.
            _DataType = value

            ' 表示書式が指定されていない場合は、デフォルト書式を設定
            If (mfnc_blnSetAlign AndAlso _FormatString.Trim.Length = 0) Then
                Select Case _DataType
                    Case DataTypeMember.Numeric
                        _FormatString = "#,##0"
                    Case DataTypeMember.Date
                        _FormatString = "yyyy/MM/dd"
                    Case DataTypeMember.DateTime
                        _FormatString = "yyyy/MM/dd HH:mm"
                    Case DataTypeMember.Time
                        _FormatString = "HH:mm"
                End Select
            End If
        End Set
    End Property


    ''' <summary>
    ''' Used both to rewrite accepted values and to show limits in error messages; for DateTime
    ''' input with a date and a time it must split into exactly two space-separated parts.
    ''' </summary>
    Public Property FormatString() As String
        Get
            Return _FormatString
        End Get
        Set(value As String)
            _FormatString = value
        End Set
    End Property


    ''' <summary>
    ''' Zero means no limit; the count is in Shift_JIS bytes, not characters, and only applies to
    ''' the Text type.
    ''' </summary>
    Public Property MaxByte() As Integer
        Get
            Return _MaxByte
        End Get
        Set(value As Integer)
            _MaxByte = value
        End Set
    End Property


    ''' <summary>
    ''' Zero disables the upper check, so a limit of exactly 0 cannot be enforced; MinValue follows
    ''' the same rule.
    ''' </summary>
    Public Property MaxValue() As Double
        Get
            Return _MaxValue
        End Get
        Set(value As Double)
            _MaxValue = value
        End Set
    End Property


    Public Property MinValue() As Double
        Get
            Return _MinValue
        End Get
        Set(value As Double)
            _MinValue = value
        End Set
    End Property


    Public Property MaxDate() As Date
        Get
            Return _MaxDate
        End Get
        Set(value As Date)
            _MaxDate = value
        End Set
    End Property


    Public Property MinDate() As Date
        Get
            Return _MinDate
        End Get
        Set(value As Date)
            _MinDate = value
        End Set
    End Property


    Public Property GotFocusColor() As Brush
        Get
            Return _GotFocusColor
        End Get
        Set(value As Brush)
            _GotFocusColor = value
        End Set
    End Property


    Public Property LostFocusColor() As Brush
        Get
            Return _LostFocusColor
        End Get
        Set(value As Brush)
            _LostFocusColor = value
        End Set
    End Property


    Public Property ErrorColor() As Brush
        Get
            Return _ErrorColor
        End Get
        Set(value As Brush)
            _ErrorColor = value
        End Set
    End Property

    '*****************************************************************
    '* WhiteList チェック
    '*
    '*  機能：WhiteList で指定されていない文字種が入力されていないかチェックを行う。
    '*  戻値：True  WhiteList に含まれない文字は含まれない
    '*        False WhiteList に含まれない文字が含まれる
    '*****************************************************************
    Private Function mfnc_blnCheckWhiteList() As Boolean
        ' Starts False so that any exception caught below makes the check fail.
        Dim blnRet As Boolean = False

        ' 入力された文字列にwhiteListに含まれない文字が含まれているかをチェックする。
        Try
            Dim blnExist As Boolean = False
            ' An empty WhiteList or empty Text passes without checking.
            If 0 < _WhiteList.Length And 0 < Text.Length Then
                Dim stTarget As String = Text
                For ii As Integer = 0 To stTarget.Length - 1
                    ' InStr returns 0 when the character is absent; the binary compare is
                    ' case-sensitive, so "a" does not match a list holding only "A".
                    If InStr(_WhiteList, stTarget.Substring(ii, 1), CompareMethod.Binary) = 0 Then
                        blnExist = True
                        Exit For
                    End If
                Next
            End If
            blnRet = Not blnExist
        Catch ex As Exception
        End Try
        Return blnRet
    End Function

    '*****************************************************************
    '* BlackList チェック
    '*
    '*  機能：BlackList で指定されている文字種が入力されていないかチェックを行う。
    '*  戻値：True  BlackList に含まれる文字は含まれない
    '*        False BlackList に含まれる文字が含まれる
    '*****************************************************************
    Private Function mfnc_blnCheckBlackList() As Boolean
        Dim blnRet As Boolean = False

        ' 入力された文字列にBlackListに含まれる文字が含まれているかをチェックする。
        Try
            Dim blnExist As Boolean = False
            If 0 < _BlackList.Length And 0 < Text.Length Then
                Dim stTarget As String = Text
                ' Loops over the list rather than the text: with BlackList "<>" and Text "a<b",
                ' the "<" is found and the check fails.
                For ii As Integer = 0 To _BlackList.Length - 1
                    If InStr(stTarget, _BlackList.Substring(ii, 1), CompareMethod.Binary) > 0 Then
                        blnExist = True
                        Exit For
                    End If
                Next
            End If
            blnRet = Not blnExist
        Catch ex As Exception
        End Try
        Return blnRet
    End Function


    '*****************************************************************
    '* 最大バイト数チェック
    '*
    '*  機能：最大バイト数を超過していないか確認する
    '*  引数：なし
    '*  戻値：True  最大バイト数以内
    '*        False 最大バイト数超過
    '*****************************************************************
    Private Function mfnc_blnCheckMaxByte() As Boolean
        Dim blnRet As Boolean = False
        Try
            Select Case _DataType
                Case DataTypeMember.Text
                    ' With MaxByte 4, "abc" (3 bytes) passes, while "abあ" counts 2 + 2 = 4 bytes
                    ' and also passes.
                    If _MaxByte = 0 OrElse LenB(Text) <= _MaxByte Then
                        blnRet = True
                    End If
                Case Else
                    blnRet = True
            End Select
        Catch ex As Exception
        End Try
        Return blnRet
    End Function
    Private Function LenB(ByVal stTarget As String) As Integer
        ' Shift_JIS stores ASCII characters in one byte and most Japanese full-width characters in
        ' two.
        Return System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(stTarget)
    End Function

    '*****************************************************************
    '* DataType チェック
    '*
    '*  機能：DataType のチェックを行う
    '*****************************************************************
    Private Function mfnc_blnCheckDataType() As Boolean
        Dim blnRet As Boolean = False
        Try
            ' 文字列入力されていない場合はチェックなし。
            If Text.Length = 0 Then
                ' Empty input passes for every type and is not reformatted; the alignment left by
                ' GotFocus also stays as is, because mfnc_blnSetAlign is not reached.
                blnRet = True
                Exit Try
            End If

            ' DataTypeに応じてチェックロジックを変更
            If mfnc_blnSetAlign() Then
                _ErrorMessage = ""
                Dim stTarget As String = Text
                Select Case _DataType
                    Case DataTypeMember.Text
                        If Not mfnc_blnCheckMaxByte() Then
                            ' 文字列入力されているかつ、最大バイト数を超えている場合はエラー
                            _ErrorMessage = "入力値が " & _MaxByte & "byte を超えています。"
                            Exit Try
                        End If
                        ' WhiteList takes precedence: when it is set, a failing BlackList is never
                        ' reported.
                        If 0 < _WhiteList.Length Then
                            If Not mfnc_blnCheckWhiteList() Then
                                _ErrorMessage = "ホワイトリストに指定されていない文字列があります。"
                            Else
                                blnRet = True
                            End If
                        ElseIf Not mfnc_blnCheckBlackList() Then
                            _ErrorMessage = "ブラックリストに指定されている文字列があります。"
                        Else
                            blnRet = True
                        End If
                    Case DataTypeMember.Numeric
                        ' 3桁カンマ区切り文字を除去
                        stTarget = stTarget.Replace(",", "")
                        ' 数値に変換できない場合はエラー
                        If Not IsNumeric(stTarget) Then
                            _ErrorMessage = "数値以外の値が入力されています。"
                            Exit Try
                        End If
                        ' フォーマットが指定されない場合はエラー
                        If _FormatString.Trim.Length = 0 Then
                            _ErrorMessage = "表示書式が指定されていません"
                            Exit Try
                        End If
                        ' With MaxValue 1000 and input "1,500", 1500 > 1000 fails with the limit
                        ' shown as "1,000" under the default "#,##0" format.
                        If 0 <> _MaxValue AndAlso _MaxValue < CDbl(stTarget) Then
                            ' 指定最大値より大きい場合はエラー
                            _ErrorMessage = "入力値が " & _MaxValue.ToString(_FormatString) & " を超えています。"
                        ElseIf 0 <> _MinValue AndAlso CDbl(stTarget) < _MinValue Then
                            ' 指定最小値より小さい場合はエラー
                            _ErrorMessage = "入力値が " & _MinValue.ToString(_FormatString) & " を下回っています。"
                        Else
                            ' Accepted input is rewritten in display form, e.g. "1234" becomes
                            ' "1,234"; the next GotFocus removes the commas again.
                            Text = Format(CDbl(stTarget), _FormatString)
                            blnRet = True
                        End If
                    Case DataTypeMember.Date, DataTypeMember.Time
                        ' 日付型に変換できない場合はエラー
                        If Not IsDate(stTarget) Then
                            ' Date and Time share one path and differ only in the wording of this
                            ' message.
                            If _DataType = DataTypeMember.Date Then
                                _ErrorMessage = "日付以外の値が入力されています。"
                            Else
                                _ErrorMessage = "時刻以外の値が入力されています。"
                            End If
                            Exit Try
                        End If
                        ' 日付型に変換できる場合



                        ' フォーマットが指定されない場合はエラー
                        If _FormatString.Trim.Length = 0 Then
                            _ErrorMessage = "表示書式が指定されていません"
                            Exit Try
                        End If

                        ' A MaxDate or MinDate left at its default means no limit. Time values are
                        ' checked against MaxDate and MinDate in the same way.
                        If _MaxDate <> Nothing AndAlso _MaxDate < Date.Parse(stTarget) Then
                            ' 指定最大値より大きい場合はエラー
                            _ErrorMessage = "入力値が " & Format(_MaxDate, _FormatString) & " を超えています。"
                        ElseIf _MinDate <> Nothing AndAlso Date.Parse(stTarget) < _MinDate Then
                            ' 指定最小値より小さい場合はエラー
                            _ErrorMessage = "入力値が " & Format(_MinDate, _FormatString) & " を下回っています。"
                        Else
                            ' A valid value is normalised to FormatString, e.g. "HH:mm" for Time.
                            Text = Format(Date.Parse(stTarget), _FormatString)
                            blnRet = True
                        End If
                    Case DataTypeMember.DateTime
                        ' 半角スペース2個以上を半角スペース1個に変換
                        While InStr(stTarget, Space(2)) <> 0
                            stTarget = stTarget.Replace(Space(2), Space(1))
                        End While
                        Dim stSplitDateTime() As String = stTarget.Split(Space(1))

                        ' Only one or two parts are handled; three or more parts leave the result
                        ' False with an empty error message.
                        Select Case stSplitDateTime.Length
                            Case 1
                                ' 日付型に変換できる場合
                                If IsDate(stSplitDateTime(0)) Then
                                    ' A single part is taken as a date alone and formatted with
                                    ' the whole FormatString, so under "yyyy/MM/dd HH:mm" the time
                                    ' shows as 00:00.
                                    Text = Format(Date.Parse(stSplitDateTime(0)), _FormatString)
                                    blnRet = True
                                Else
                                    _ErrorMessage = "日付以外の値が入力されています。"
                                End If
                            Case 2
                                ' Expands bare numbers before parsing: "15 9" becomes day 15 of
                                ' the current month and 9:00:00.
                                stSplitDateTime(0) = mfnc_strOnlyDay(stSplitDateTime(0))
                                stSplitDateTime(1) = mfnc_strOnlyHour(stSplitDateTime(1))
                                ' 日付型に変換できない場合
                                If Not IsDate(stSplitDateTime(0)) OrElse Not IsDate(stSplitDateTime(1)) Then
                                    ' エラー
                                    _ErrorMessage = "日付以外の値が入力されています。"
                                    Exit Try
                                End If

                                ' フォーマットが指定されない場合はエラー
                                If _FormatString.Trim.Length = 0 Then
                                    _ErrorMessage = "表示書式が指定されていません"
                                    Exit Try
                                End If


                                ' 表示する書式をセットする。
                                Dim stOneStr As String = _FormatString
                                While InStr(stOneStr, Space(2)) <> 0
                                    stOneStr = stOneStr.Replace(Space(2), Space(1))
                                End While
                                ' The format is split the same way as the input so that each half
                                ' is formatted separately.
                                Dim stSplitFormat() As String = stOneStr.Split(Space(1))

                                ' The default "yyyy/MM/dd HH:mm" gives two parts; a format with no
                                ' space or with extra spaces fails here.
                                If stSplitFormat.Length <> 2 Then
                                    ' 書式指定と見なせない場合

                                    _ErrorMessage = "指定された表示書式が不正です。"
                                    Exit Try
                                End If
                                ' With input "15 9" and the default format, the date part uses
                                ' "yyyy/MM/dd" and the time part "HH:mm", ending in " 09:00".
                                Text = Format(Date.Parse(stSplitDateTime(0)), stSplitFormat(0)) & Space(1) & Format(Date.Parse(stSplitDateTime(1)), stSplitFormat(1))
                                blnRet = True
                        End Select
                End Select
            End If
        Catch ex As Exception
        End Try
        Return blnRet
    End Function
    ''' <summary>
    ''' Returns the input unchanged when it already parses as a date, or prefixes the current year
    ''' and month to a bare number such as "15"; anything else, or a day the month lacks (DateValue
    ''' throws), gives an empty string, which the caller's IsDate check then rejects.
    ''' </summary>
    Private Function mfnc_strOnlyDay(strDate As String) As String
        Dim stRet As String = ""
        Try

            If IsDate(strDate) Then
                stRet = strDate
            Else
                ' 数字の場合は日付として解釈させる
                If IsNumeric(strDate) Then
                    stRet = CStr(DateValue(Now.ToString("yyyy/MM/") & strDate))
                End If
            End If
        Catch ex As Exception
        End Try
        Return stRet
    End Function
    ''' <summary>
    ''' Turns a bare number into whole hours: "9" becomes "9:00:00" before TimeValue; an
    ''' out-of-range hour such as "25" throws inside the Try and yields an empty string, which the
    ''' caller rejects.
    ''' </summary>
    Private Function mfnc_strOnlyHour(strDate As String) As String
        Dim stRet As String = ""
        Try
            If IsDate(strDate) Then
                stRet = strDate
            Else
                ' 数字の場合は時刻として解釈させる
                If IsNumeric(strDate) Then
                    stRet = CStr(TimeValue(strDate & ":00:00"))
                End If
            End If
        Catch ex As Exception
        End Try
        Return stRet
    End Function
    '*****************************************************************
    '* 文字の置き場所を設定する
    '*
    '*  機能：指定されいるデータ属性に応じて入力される文字列の配置を変更する
    '*        数値      右詰め
    '*        日付      中央
    '*        その他    左詰め
    '*
    '*****************************************************************
    Private Function mfnc_blnSetAlign() As Boolean
        ' The Text type sets no alignment here, so it keeps whatever TextAlignment it had, which
        ' after GotFocus is Left.
        Dim blnRet As Boolean = False
        Try
            Select Case _DataType
                Case DataTypeMember.Numeric
                    Me.TextAlignment = Windows.TextAlignment.Right
                Case DataTypeMember.Date
                    Me.TextAlignment = Windows.TextAlignment.Center
                Case DataTypeMember.DateTime
                    Me.TextAlignment = Windows.TextAlignment.Center
                Case DataTypeMember.Time
                    Me.TextAlignment = Windows.TextAlignment.Center
            End Select
            blnRet = True
        Catch ex As Exception
        End Try
        Return blnRet
    End Function

    '*****************************************************************
    '* イベントハンドラ
    '*
    '*****************************************************************


    '*****************************************************************
    '* フォーカス取得時
    '*  背景色を変更する。
    Private Sub wpfTextBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus

        ' Numeric commas are removed on entry so the user edits the raw digits;
        ' mfnc_blnCheckDataType puts them back on LostFocus.
        Me.Background = _GotFocusColor
        ' フォーカス取得時に3桁カンマを除去
        Select Case _DataType
            Case DataTypeMember.Numeric
                Me.Text = Text.Replace(",", "")
        End Select
        ' Editing is always left-aligned; LostFocus restores the type's alignment through
        ' mfnc_blnCheckDataType.
        TextAlignment = Windows.TextAlignment.Left
        ' 入力済み文字列がある場合は全選択された状態にする
        If Text.Length > 0 Then
            ' Selecting everything lets typing replace the old value at once.
            SelectAll()
        End If
    End Sub

    '*****************************************************************
    '* フォーカス喪失時
    '*  入力チェックを行う。
    '*      入力例外であった場合
    '*          背景色をエラー色に変更する
    '*          エラーメッセージを設定する。
    Private Sub wpfTextBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        ' Validation runs only here, so an invalid value typed into a box that never loses focus
        ' is never reported.
        If mfnc_blnCheckDataType() Then
            ' 入力チェックOK
            Me.Background = _LostFocusColor
        Else
            ' 入力チェックNGの場合、背景色をエラー色に変更する。
            Me.Background = _ErrorColor
            ' Subscribers receive the message set by mfnc_blnCheckDataType; it is an empty string
            ' when an exception or an unhandled part count caused the failure.
            RaiseEvent OnError(_ErrorMessage)
        End If
    End Sub
    ''' <summary>
    ''' On the first click the control takes focus and marks the event handled, so the TextBox's own
    ''' click handling does not move the caret and undo the SelectAll done in GotFocus; later clicks
    ''' while focused act normally.
    ''' </summary>
    Private Sub wpfTextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
        ' もしTextBoxがまだフォーカスを得ていなければ、フォーカスを取得する

        If Not Me.IsFocused Then
            ' フォーカスを取得して
            Me.Focus()
            ' イベントの発生源に既に設定されているハンドラを実行しない
            e.Handled = True
        End If
    End Sub

End Class
