Option Compare Text
Imports Foxtable
Imports Foxtable.Font
Imports System.Data
Imports C1.C1Excel
Imports System.Drawing.Printing


''' <summary>
''' Helper functions that callers reach through an Args() array. The query functions each build a
''' new SQLCommand on the same named connection and read the table again on every call. The
''' conversion functions look the argument up in one array and return the entry at the same index of
''' a parallel array. When nothing matches, they fall off the end and return Nothing.
''' </summary>
Public Module UserCode

    ''' <summary>
    ''' Args is never read. No return type is declared, so the truncated server date is returned as
    ''' an Object.
    ''' </summary>
    Function A服务器时间(ByVal Args() As Object)
        Dim oSQLCommand As New SQLCommand
        '请修改为你的连接名
        oSQLCommand.ConnectionName = "华泰内控系统-ERP"
        ' The date comes from the database server's clock, not the local machine's, so every
        ' client sees the same date.
        oSQLCommand.CommandText = "Select Date()"
        ' CDate turns the scalar returned by the server into a Date, so the time part can then be
        ' dropped.
        Dim oValue As Date = CDate(oSQLCommand.ExecuteScalar())
        ' Drops the time part so the result is midnight of the server's date, for date-only
        ' comparisons.
        oValue = oValue.Date
        Return oValue
    End Function

    ''' <summary>
    ''' Uses the same connection and pattern as A服务器时间 but does not truncate. Two calls on the same
    ''' day return different values here, while A服务器时间 returns the same value for both.
    ''' </summary>
    Function A服务器精确时间(ByVal Args() As Object)
        Dim oSQLCommand As New SQLCommand
        '请修改为你的连接名
        oSQLCommand.ConnectionName = "华泰内控系统-ERP"
        ' Keeps the time part; use this one when the exact moment matters.
        oSQLCommand.CommandText = "Select now()"
        Dim oValue As Date = CDate(oSQLCommand.ExecuteScalar())
        Return oValue
    End Function

    '授权
    Function A授权(ByVal Args() As Object) As Object
        ' Args is not read. Ashouquan, Ashouquan导航分组 and Ashouquan功能模块 pass their own Args through
        ' and then search the rows returned here.
        Dim oSQLCommand As New SQLCommand
        '请修改为你的连接名
        oSQLCommand.ConnectionName = "华泰内控系统-ERP"
        oSQLCommand.CommandText = "Select * From {授权}"
        ' Reads the whole table on every call with no filter or caching, so callers needing it
        ' repeatedly should keep the result.
        Dim oDataTable As Foxtable.DataTable = oSQLCommand.ExecuteReader()
        Return oDataTable
    End Function
    '区域部门岗位
    Function A区域部门岗位(ByVal Args() As Object) As Object
        ' Returns every row of the table unfiltered and uncached, following the same pattern as
        ' A授权.
        Dim oSQLCommand As New SQLCommand
        '请修改为你的连接名
        oSQLCommand.ConnectionName = "华泰内控系统-ERP"
        oSQLCommand.CommandText = "Select * From {区域部门岗位}"
        Dim oDataTable As Foxtable.DataTable = oSQLCommand.ExecuteReader()
        Return oDataTable
    End Function
    '参数设定表
    Function A参数设定表(ByVal Args() As Object) As Object
        ' Returns every parameter row in one table, so callers must pick out the row or column
        ' they need themselves.
        Dim oSQLCommand As New SQLCommand
        '请修改为你的连接名
        oSQLCommand.ConnectionName = "华泰内控系统-ERP"
        oSQLCommand.CommandText = "Select * From {参数设定}"
        Dim oDataTable As Foxtable.DataTable = oSQLCommand.ExecuteReader()
        Return oDataTable
    End Function

    ''' <summary>
    ''' Maps a Chinese numeral to digits, the reverse of A整数转换. For example, "十二" sits at index 11,
    ''' so "12" comes back. Anything outside 一 to 三十一 returns Nothing.
    ''' </summary>
    Function A数值转换(ByVal Args() As Object)
        'A数值转换(D1)，D1为任意单元格
        Dim str, chineseNumerals(), digits() As String
        Dim I As Integer
        str = CStr(Args(0))
        ' Both arrays hold 31 entries (upper bound 30) and must stay in the same order, because
        ' position alone links a numeral to its digits.
        chineseNumerals = New String(30) {"一", "二", "三", "四", "五", "六", "七", "八", "九", "十", "十一", "十二", "十三", "十四", "十五", "十六", "十七", "十八", "十九", "二十", "二十一", "二十二", "二十三", "二十四", "二十五", "二十六", "二十七", "二十八", "二十九", "三十", "三十一"}
        digits = New String(30) {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"}
        For I = 0 To chineseNumerals.Length - 1
            If chineseNumerals(I) = Args(0) Then
                Return digits(I)
            End If
        Next

    End Function

    ''' <summary>
    ''' Maps zero-padded digits to Chinese numerals. For example, "12" sits at index 11 and gives
    ''' "十二".
    ''' </summary>
    Function A数值转换1(ByVal Args() As Object)
        Dim str, chineseNumerals(), paddedDigits() As String
        Dim I As Integer
        str = CStr(Args(0))
        paddedDigits = New String(30) {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"}
        chineseNumerals = New String(30) {"一", "二", "三", "四", "五", "六", "七", "八", "九", "十", "十一", "十二", "十三", "十四", "十五", "十六", "十七", "十八", "十九", "二十", "二十一", "二十二", "二十三", "二十四", "二十五", "二十六", "二十七", "二十八", "二十九", "三十", "三十一"}
        For I = 0 To paddedDigits.Length - 1
            ' Only zero-padded input matches here: "05" gives "五" but "5" gives Nothing. A整数转换
            ' takes unpadded digits.
            If paddedDigits(I) = Args(0) Then
                Return chineseNumerals(I)
            End If
        Next
    End Function

    ''' <summary>
    ''' Pads 1 to 9 to two digits. For example, "7" sits at index 6 and returns "07". A数值转换3 undoes
    ''' this.
    ''' </summary>
    Function A数值转换2(ByVal Args() As Object)
        Dim str, digits(), paddedDigits() As String
        Dim I As Integer
        str = CStr(Args(0))
        digits = New String(8) {"1", "2", "3", "4", "5", "6", "7", "8", "9"}
        paddedDigits = New String(8) {"01", "02", "03", "04", "05", "06", "07", "08", "09"}
        For I = 0 To digits.Length - 1
            ' Only 1 to 9 are padded; "10" and above return Nothing instead of being passed
            ' through.
            If digits(I) = Args(0) Then
                Return paddedDigits(I)
            End If
        Next
    End Function

    ''' <summary>
    ''' Removes the leading zero, the reverse of A数值转换2. For example, "07" gives "7".
    ''' </summary>
    Function A数值转换3(ByVal Args() As Object)
        Dim str, paddedDigits(), digits() As String
        Dim I As Integer
        str = CStr(Args(0))
        paddedDigits = New String(8) {"01", "02", "03", "04", "05", "06", "07", "08", "09"}
        digits = New String(8) {"1", "2", "3", "4", "5", "6", "7", "8", "9"}
        For I = 0 To paddedDigits.Length - 1
            ' Only "01" to "09" are mapped; "10" and above return Nothing.
            If paddedDigits(I) = Args(0) Then
                Return digits(I)
            End If
        Next
    End Function

    ''' <summary>
    ''' Maps Chinese numerals to zero-padded digits, the padded counterpart of A数值转换.
    ''' </summary>
    Function A数值转换4(ByVal Args() As Object)
        Dim str, chineseNumerals(), paddedDigits() As String
        Dim I As Integer
        str = CStr(Args(0))
        chineseNumerals = New String(30) {"一", "二", "三", "四", "五", "六", "七", "八", "九", "十", "十一", "十二", "十三", "十四", "十五", "十六", "十七", "十八", "十九", "二十", "二十一", "二十二", "二十三", "二十四", "二十五", "二十六", "二十七", "二十八", "二十九", "三十", "三十一"}
        paddedDigits = New String(30) {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"}
        For I = 0 To chineseNumerals.Length - 1
            ' Always yields two digits, for example "三" gives "03" and "二十" gives "20".
            If chineseNumerals(I) = Args(0) Then
                Return paddedDigits(I)
            End If
        Next
    End Function

    ''' <summary>
    ''' Maps digits to Chinese numerals, the reverse of A数值转换. For example, "31" sits at index 30
    ''' and gives "三十一".
    ''' </summary>
    Function A整数转换(ByVal Args() As Object)
        Dim str, chineseNumerals(), digits() As String
        Dim I As Integer
        str = CStr(Args(0))
        digits = New String(30) {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23", "24", "25", "26", "27", "28", "29", "30", "31"}
        chineseNumerals = New String(30) {"一", "二", "三", "四", "五", "六", "七", "八", "九", "十", "十一", "十二", "十三", "十四", "十五", "十六", "十七", "十八", "十九", "二十", "二十一", "二十二", "二十三", "二十四", "二十五", "二十六", "二十七", "二十八", "二十九", "三十", "三十一"}
        For I = 0 To digits.Length - 1
            ' Only unpadded digits match: "5" gives "五", while "05" gives Nothing.
            If digits(I) = Args(0) Then
                Return chineseNumerals(I)
            End If
        Next
    End Function

    'shouquan:当前登录用户是否拥有该导航分组、功能模块、流程的权限
    Function Ashouquan(ByVal Args() As Object) As Object
        ' Args(0), Args(1) and Args(2) are matched against the navigation group, module and
        ' process columns. The permission table is read from the database again on every call.
        Dim oDataTable As Foxtable.DataTable = A授权(Args)
        For Each dr As Foxtable.DataRow In oDataTable.DataRows
            ' All three columns must equal the arguments. Several rows may share the same triple,
            ' and the first one that lists the user ends the loop with True.
            If dr("导航分组") = Args(0) And dr("功能模块") = Args(1) And dr("流程") = Args(2) Then
                If A用户在列(dr) Then Return True
            End If
        Next
        Return False
    End Function

    'shouquan导航分组:当前登录用户在该导航分组下是否拥有任一权限
    Function Ashouquan导航分组(ByVal Args() As Object) As Object
        Dim oDataTable As Foxtable.DataTable = A授权(Args)
        For Each dr As Foxtable.DataRow In oDataTable.DataRows
            ' And does not short-circuit, so A用户在列 is evaluated for every row, even when the group
            ' does not match.
            If dr("导航分组") = Args(0) And A用户在列(dr) Then Return True
        Next
        Return False
    End Function

    'shouquan功能模块:当前登录用户在该功能模块下是否拥有任一权限
    Function Ashouquan功能模块(ByVal Args() As Object) As Object
        Dim oDataTable As Foxtable.DataTable = A授权(Args)
        For Each dr As Foxtable.DataRow In oDataTable.DataRows
            ' Works like Ashouquan导航分组 but is keyed on the module column. A user listed on any row
            ' of that module passes, whatever its group.
            If dr("功能模块") = Args(0) And A用户在列(dr) Then Return True
        Next
        Return False
    End Function

    '授权行的用户列表(逗号分隔)中是否有当前登录用户
    Function A用户在列(ByVal dr As Foxtable.DataRow) As Boolean
        ' The 用户 cell holds comma-separated names. Splitting on "," and then trimming means "a, b"
        ' still matches user b despite the space.
        For Each name As String In CStr(dr("用户")).Split(",")
            ' Blank entries left by stray commas are skipped. Under Option Compare Text, the name
            ' match is a text comparison rather than a binary one.
            If name.Trim() <> "" And name.Trim() = User.Name Then Return True
        Next
        Return False
    End Function

    '登录用户人事信息:当前登录用户在人事档案中的行
    Function A登录用户人事信息(ByVal Args() As Object) As Object
        Dim oSQLCommand As New SQLCommand
        '请修改为你的连接名
        oSQLCommand.ConnectionName = "华泰内控系统-ERP"
        ' Reads the whole personnel table, then scans it on the client for the current user's
        ' name.
        oSQLCommand.CommandText = "Select * From {人事档案}"
        Dim oDataTable As Foxtable.DataTable = oSQLCommand.ExecuteReader()
        For Each dr As Foxtable.DataRow In oDataTable.DataRows
            ' Returns the first row whose 姓名 equals User.Name, so if two people share a name the
            ' earlier row wins. Returns Nothing when no row matches.
            If dr("姓名") = User.Name Then Return dr
        Next
        Return Nothing
    End Function

End Module
