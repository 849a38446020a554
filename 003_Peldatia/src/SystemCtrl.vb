Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' System services shared by every part: registry, starting programs and pages, the licence
''' checks, character helpers, and the window calls. The Windows API is not there under Mono, so
''' the window calls act in managed code on this program's own windows (a handle is an Integer,
''' as the callers pass Handle.ToInt32), and on other programs' windows through the X server
''' (stubs/X11). The web members are in SystemCtrl.Web.vb.
''' </summary>
Partial Public Module SystemCtrl
    Public Const SW_HIDE As Integer = 0
    Public Const SW_RESTORE As Integer = 9

    Private Const CustomerKey As String = "Software\Francophonie\Peldatia\Customer Info"

#Region "Registry"
    Public Function RegReadData_User(ByVal subKey As String, ByVal name As String, ByVal defaultValue As Object) As Object
        Return RegRead(Registry.CurrentUser, subKey, name, defaultValue)
    End Function

    Public Function RegReadData_Machine(ByVal subKey As String, ByVal name As String, ByVal defaultValue As Object) As Object
        Return RegRead(Registry.LocalMachine, subKey, name, defaultValue)
    End Function

    Private Function RegRead(ByVal root As RegistryKey, ByVal subKey As String, ByVal name As String, ByVal defaultValue As Object) As Object
        Try
            Using key As RegistryKey = root.OpenSubKey(subKey)
                If key Is Nothing Then Return defaultValue
                Return key.GetValue(name, defaultValue)
            End Using
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    Public Sub RegWriteData_User(ByVal subKey As String, ByVal name As String, ByVal value As Object)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(subKey)
            key.SetValue(name, value)
        End Using
    End Sub
#End Region

#Region "Programs, pages and help"
    ''' <summary>
    ''' Opens a URL or document, or starts a program. A bare file name is looked for in the
    ''' program folder first, since not every caller sets the current directory there.
    ''' </summary>
    Public Sub ShellStart(ByVal target As String)
        Try
            Dim local As String = Path.Combine(FrDataBase.FrDBConstants.ApplicationPath, target)
            If Not target.Contains("://") AndAlso File.Exists(local) Then target = local
            Dim psi As New ProcessStartInfo(target)
            psi.UseShellExecute = True
            Process.Start(psi)
        Catch ex As Exception
            Debug.WriteLine("ShellStart " & target & ": " & ex.Message)
        End Try
    End Sub

    Public Sub ShowHelp()
        ShellStart("help.chm")
    End Sub

    Public Sub GoHomePage()
        ShellStart(WebSiteRoot)
    End Sub

    Public Sub showSupport(ByVal hwnd As Integer)
        ShellStart(WebSiteRoot & "support.htm")
    End Sub

    Public Sub showRegHelp(ByVal hwnd As Integer)
        ShellStart(WebSiteRoot & "reghelp.htm")
    End Sub

    Public Sub showBuyCDHelp(ByVal hwnd As Integer)
        ShellStart(WebSiteRoot & "buy.htm")
    End Sub

    ''' <summary>
    ''' Asks the main program to look the word up: it reads rev_request when it starts.
    ''' </summary>
    Public Sub SearchInPeldatia(ByVal word As String)
        RegWriteData_User("Software\Francophonie\Peldatia\Miscellaneous", "rev_request", word)
        ShellStart("Peldatia.exe")
    End Sub

    ''' <summary>Closes the main window, the first form the program opened, and ends the program: under
    ''' Mono, a close from inside a modal dialog does not end Application.Run.</summary>
    Public Sub CloseMainForm()
        If Application.OpenForms.Count > 0 Then Application.OpenForms(0).Close()
        Application.Exit()
    End Sub

    ''' <summary>No splash screen is shown by this program, so there is nothing to close.</summary>
    Public Sub CloseSplash()
    End Sub

    Public Sub OptmizeMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
#End Region

#Region "Start page"
    ''' <summary>A tip for the start page: a line picked at random from frqod\tips.frqod.</summary>
    Public Sub GetTip(ByVal config As Configuration, ByRef tip As String)
        tip = PickLine("tips.frqod")
    End Sub

    ''' <summary>The local proverb of the day: a line picked at random from frqod\proverbs.frqod.</summary>
    Public Sub GetLocalProverb(ByVal config As Configuration, ByRef text As String)
        text = PickLine("proverbs.frqod")
    End Sub

    ' The files hold one entry a line (UTF-8, HTML allowed); blank lines are skipped.
    Private Function PickLine(ByVal fileName As String) As String
        Try
            Dim lines As String() = File.ReadAllLines(Path.Combine(Application.StartupPath, "frqod", fileName)).Where(Function(l) l.Trim() <> "").ToArray()
            If lines.Length = 0 Then Return ""
            Return lines(New Random().Next(lines.Length))
        Catch ex As IOException
            Return ""
        End Try
    End Function
#End Region

#Region "Licence"
    ''' <summary>
    ''' Eight hex digits derived from the machine's id (or, lacking one, its name), so the code
    ''' stays the same across runs. "00000000" would mean no usable code.
    ''' </summary>
    Public Function getMachineCode() As String
        Dim seed As String = Environment.MachineName
        For Each f As String In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
            If File.Exists(f) Then seed = File.ReadAllText(f).Trim() : Exit For
        Next
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Dim h As Byte() = md5.ComputeHash(Text.Encoding.UTF8.GetBytes(seed))
            Return BitConverter.ToString(h, 0, 4).Replace("-", "")
        End Using
    End Function

    ''' <summary>The variant of a machine code that keys of older versions were made for.</summary>
    Public Function getDiffMachineCode(ByVal code As String) As String
        Return StrReverse(code)
    End Function

    Public Function GetLocalRegCode() As String
        Return CStr(RegReadData_User(CustomerKey, "SerialCode", ""))
    End Function

    ''' <summary>No licence codes are issued for this build: every code is refused.</summary>
    Public Function ValidLicenseCode(ByVal code As String) As Boolean
        Return False
    End Function

    ''' <summary>No serial keys are issued for this build: every key is refused.</summary>
    Public Function CheckREGKey(ByVal machineCode As String, ByVal regKey As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The installer's date (HKLM, yyyyMMdd) when there is one, else the date of the first run,
    ''' which is recorded then.
    ''' </summary>
    Public Function GetInstallDate() As Date
        Dim d As Date
        Dim s As String = CStr(RegReadData_Machine("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Peldatia_is1", "InstallDate", ""))
        If Date.TryParseExact(s, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d) Then Return d
        s = CStr(RegReadData_User(CustomerKey, "InstallDate", ""))
        If Date.TryParseExact(s, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d) Then Return d
        RegWriteData_User(CustomerKey, "InstallDate", Today.ToString("yyyyMMdd"))
        Return Today
    End Function
#End Region

#Region "Chinese characters"
    ' Pairs of a simplified character and its traditional form.
    Private Const SimpTradPairs As String =
        "爱愛 碍礙 袄襖 罢罷 摆擺 败敗 办辦 帮幫 宝寶 报報 备備 贝貝 笔筆 毕畢 闭閉 边邊 编編 变變 标標 别別 宾賓 补補 " &
        "财財 参參 惨慘 蚕蠶 仓倉 层層 产產 长長 尝嘗 偿償 厂廠 场場 畅暢 车車 彻徹 尘塵 陈陳 衬襯 称稱 诚誠 惩懲 迟遲 " &
        "齿齒 冲衝 虫蟲 宠寵 丑醜 础礎 储儲 处處 触觸 传傳 疮瘡 闯闖 创創 锤錘 纯純 词詞 辞辭 聪聰 丛叢 从從 错錯 达達 " &
        "带帶 单單 胆膽 担擔 当當 挡擋 档檔 党黨 导導 岛島 灯燈 敌敵 递遞 点點 电電 垫墊 淀澱 钓釣 调調 叠疊 顶頂 订訂 " &
        "东東 动動 冻凍 独獨 读讀 断斷 锻鍛 队隊 对對 吨噸 顿頓 夺奪 堕墮 鹅鵝 恶惡 儿兒 尔爾 饵餌 发發 罚罰 阀閥 范範 " &
        "饭飯 访訪 纺紡 飞飛 废廢 费費 纷紛 坟墳 奋奮 愤憤 粪糞 丰豐 风風 疯瘋 锋鋒 缝縫 凤鳳 肤膚 抚撫 辅輔 妇婦 复復 " &
        "负負 该該 盖蓋 赶趕 钢鋼 刚剛 纲綱 岗崗 搁擱 阁閣 个個 给給 宫宮 巩鞏 贡貢 沟溝 构構 购購 够夠 顾顧 刮颳 挂掛 " &
        "关關 观觀 馆館 惯慣 贯貫 广廣 归歸 龟龜 规規 轨軌 贵貴 柜櫃 滚滾 锅鍋 国國 过過 韩韓 汉漢 号號 轰轟 红紅 后後 " &
        "护護 沪滬 华華 画畫 划劃 话話 怀懷 坏壞 欢歡 环環 还還 换換 唤喚 黄黃 挥揮 辉輝 汇匯 会會 绘繪 贿賄 秽穢 荤葷 " &
        "浑渾 获獲 货貨 祸禍 击擊 机機 积積 饥飢 鸡雞 级級 极極 几幾 计計 记記 纪紀 际際 济濟 剂劑 继繼 绩績 价價 驾駕 " &
        "夹夾 坚堅 歼殲 间間 艰艱 监監 拣揀 茧繭 检檢 减減 简簡 见見 荐薦 舰艦 渐漸 践踐 键鍵 剑劍 将將 奖獎 讲講 酱醬 " &
        "胶膠 骄驕 娇嬌 脚腳 搅攪 觉覺 较較 阶階 节節 杰傑 洁潔 结結 紧緊 仅僅 进進 尽盡 劲勁 经經 惊驚 竞競 静靜 净淨 " &
        "镜鏡 径徑 纠糾 旧舊 驹駒 举舉 剧劇 惧懼 据據 绝絕 决決 诀訣 军軍 开開 凯凱 壳殼 课課 垦墾 恳懇 库庫 块塊 夸誇 " &
        "宽寬 矿礦 况況 亏虧 扩擴 阔闊 腊臘 蜡蠟 来來 赖賴 兰蘭 拦攔 栏欄 蓝藍 篮籃 览覽 懒懶 烂爛 滥濫 劳勞 乐樂 垒壘 " &
        "泪淚 类類 离離 礼禮 里裡 历歷 丽麗 厉厲 励勵 联聯 怜憐 连連 帘簾 莲蓮 练練 炼煉 恋戀 脸臉 凉涼 两兩 辆輛 谅諒 " &
        "疗療 辽遼 猎獵 邻鄰 临臨 灵靈 铃鈴 龄齡 岭嶺 领領 刘劉 龙龍 楼樓 卢盧 炉爐 录錄 陆陸 驴驢 吕呂 虑慮 绿綠 乱亂 " &
        "轮輪 论論 伦倫 罗羅 萝蘿 逻邏 锣鑼 箩籮 骡騾 络絡 妈媽 马馬 码碼 骂罵 吗嗎 买買 卖賣 迈邁 麦麥 满滿 猫貓 贸貿 " &
        "么麼 没沒 门門 闷悶 们們 梦夢 弥彌 谜謎 绵綿 庙廟 灭滅 鸣鳴 铭銘 谬謬 亩畝 纳納 难難 恼惱 脑腦 闹鬧 内內 拟擬 " &
        "鸟鳥 宁寧 农農 浓濃 诺諾 欧歐 盘盤 赔賠 喷噴 鹏鵬 骗騙 飘飄 频頻 贫貧 苹蘋 凭憑 评評 扑撲 铺鋪 朴樸 谱譜 齐齊 " &
        "骑騎 岂豈 启啟 气氣 弃棄 铅鉛 迁遷 签簽 谦謙 钱錢 钳鉗 浅淺 枪槍 墙牆 抢搶 强強 桥橋 乔喬 侨僑 窍竅 窃竊 亲親 " &
        "轻輕 氢氫 倾傾 庆慶 穷窮 区區 驱驅 躯軀 趋趨 权權 劝勸 却卻 确確 让讓 扰擾 热熱 认認 荣榮 软軟 锐銳 闰閏 润潤 " &
        "洒灑 赛賽 伞傘 丧喪 扫掃 涩澀 杀殺 纱紗 晒曬 闪閃 陕陝 伤傷 赏賞 烧燒 绍紹 赊賒 摄攝 设設 绅紳 审審 婶嬸 肾腎 " &
        "渗滲 声聲 绳繩 胜勝 圣聖 师師 诗詩 狮獅 湿濕 时時 实實 识識 驶駛 势勢 适適 释釋 饰飾 视視 试試 寿壽 兽獸 书書 " &
        "属屬 树樹 术術 数數 帅帥 双雙 谁誰 税稅 顺順 说說 硕碩 丝絲 饲飼 耸聳 苏蘇 诉訴 肃肅 虽雖 随隨 岁歲 孙孫 损損 " &
        "笋筍 缩縮 锁鎖 琐瑣 态態 谈談 叹嘆 摊攤 汤湯 烫燙 涛濤 讨討 腾騰 誊謄 题題 体體 条條 铁鐵 听聽 厅廳 头頭 图圖 " &
        "涂塗 团團 颓頹 驼駝 袜襪 湾灣 弯彎 万萬 网網 违違 围圍 为為 伟偉 伪偽 纬緯 卫衛 谓謂 温溫 闻聞 稳穩 问問 窝窩 " &
        "卧臥 乌烏 呜嗚 吴吳 无無 误誤 务務 雾霧 牺犧 习習 戏戲 细細 虾蝦 吓嚇 鲜鮮 闲閒 贤賢 险險 县縣 现現 宪憲 线線 " &
        "献獻 乡鄉 详詳 响響 项項 晓曉 协協 胁脅 写寫 泻瀉 谢謝 兴興 须須 许許 叙敘 续續 绪緒 悬懸 选選 学學 寻尋 训訓 " &
        "讯訊 逊遜 压壓 鸦鴉 鸭鴨 亚亞 哑啞 严嚴 盐鹽 颜顏 验驗 厌厭 艳艷 扬揚 杨楊 养養 样樣 阳陽 痒癢 钥鑰 药藥 爷爺 " &
        "页頁 业業 叶葉 医醫 仪儀 遗遺 亿億 忆憶 艺藝 议議 义義 异異 阴陰 银銀 饮飲 隐隱 应應 婴嬰 营營 赢贏 拥擁 佣傭 " &
        "优優 忧憂 邮郵 犹猶 于於 鱼魚 渔漁 与與 语語 屿嶼 预預 狱獄 誉譽 园園 员員 圆圓 远遠 愿願 约約 跃躍 阅閱 悦悅 " &
        "云雲 运運 晕暈 韵韻 杂雜 灾災 载載 暂暫 赞贊 脏髒 凿鑿 枣棗 灶竈 则則 责責 择擇 泽澤 贼賊 赠贈 闸閘 斋齋 债債 " &
        "战戰 张張 涨漲 帐帳 账賬 胀脹 赵趙 这這 针針 侦偵 诊診 阵陣 镇鎮 争爭 挣掙 证證 郑鄭 帜幟 职職 织織 执執 纸紙 " &
        "质質 挚摯 终終 钟鐘 种種 肿腫 众眾 昼晝 诸諸 猪豬 烛燭 嘱囑 筑築 驻駐 专專 砖磚 转轉 赚賺 庄莊 装裝 妆妝 壮壯 " &
        "状狀 准準 资資 综綜 总總 纵縱 组組 钻鑽 译譯 册冊 删刪 显顯 输輸 链鏈 维維 统統 户戶 询詢 请請 额額 颗顆 饼餅 " &
        "饱飽 饿餓 侠俠 侧側 俭儉 兑兌 匀勻 娱娛 寝寢 峡峽 币幣 弹彈 毁毀 残殘 测測 灿燦 烟煙 烦煩 牵牽 笼籠 粮糧 纹紋 " &
        "绕繞 缓緩 肠腸 谨謹 贴貼 辈輩 销銷 咏詠 坠墜 壶壺 奥奧 横橫 浏瀏 钮鈕 鉴鑑"
    Private mS2T As Dictionary(Of Char, Char)
    Private mT2S As Dictionary(Of Char, Char)

    Private Sub LoadPairs()
        If mS2T IsNot Nothing Then Return
        Dim s2t As New Dictionary(Of Char, Char), t2s As New Dictionary(Of Char, Char)
        For Each p As String In SimpTradPairs.Split(" "c)
            If p.Length = 2 AndAlso p(0) <> p(1) Then
                s2t(p(0)) = p(1)
                If Not t2s.ContainsKey(p(1)) Then t2s(p(1)) = p(0)
            End If
        Next
        mT2S = t2s : mS2T = s2t
    End Sub

    Private Function MapChars(ByVal s As String, ByVal map As Dictionary(Of Char, Char)) As String
        If String.IsNullOrEmpty(s) Then Return s
        Dim cs As Char() = s.ToCharArray()
        Dim c As Char
        For i As Integer = 0 To cs.Length - 1
            If map.TryGetValue(cs(i), c) Then cs(i) = c
        Next
        Return New String(cs)
    End Function

    ''' <summary>The kind of a character: western letter or digit, Chinese (ideographs and CJK punctuation), space, quotation mark or other.</summary>
    Public Function CheckCharType(ByVal c As Char) As FrDataBase.DBEnums.CHAR_TYPE
        If Char.IsWhiteSpace(c) Then Return FrDataBase.DBEnums.CHAR_TYPE.SPACE
        Select Case AscW(c)
            Case &H22, &HAB, &HBB, &H201C, &H201D, &H201E, &H2039, &H203A : Return FrDataBase.DBEnums.CHAR_TYPE.GUILLEMET
        End Select
        If (c >= ChrW(&H4E00) AndAlso c <= ChrW(&H9FFF)) OrElse (c >= ChrW(&H3400) AndAlso c <= ChrW(&H4DBF)) OrElse
           (c >= ChrW(&H3000) AndAlso c <= ChrW(&H303F)) OrElse (c >= ChrW(&HFF00) AndAlso c <= ChrW(&HFFEF)) Then Return FrDataBase.DBEnums.CHAR_TYPE.CHINESE_CHAR
        If AscW(c) < &H250 AndAlso Char.IsLetterOrDigit(c) Then Return FrDataBase.DBEnums.CHAR_TYPE.WESTEN_CHAR
        Return FrDataBase.DBEnums.CHAR_TYPE.OTHER
    End Function

    ''' <summary>Simplified to traditional Chinese, in place.</summary>
    Public Sub GetBig5(ByRef s As String)
        LoadPairs()
        s = MapChars(s, mS2T)
    End Sub

    ''' <summary>Traditional to simplified Chinese, in place.</summary>
    Public Sub GetGB(ByRef s As String)
        LoadPairs()
        s = MapChars(s, mT2S)
    End Sub
#End Region

#Region "Windows (managed for this program's own windows, X for other programs')"
    Private Function FromHwnd(ByVal hwnd As Integer) As Control
        If hwnd = 0 OrElse hwnd = -1 Then Return Nothing
        Return Control.FromHandle(New IntPtr(hwnd))
    End Function

    ''' <summary>
    ''' WM_NCLBUTTONDOWN (&amp;HA1) with HTCAPTION (2) moves the form with the mouse and with
    ''' HTRIGHT (11) drags its right edge, until the button is let go. Any other message goes to
    ''' the window's WndProc. A handle that is not this program's gets nothing.
    ''' </summary>
    Public Function SendMessage(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim ctl As Control = FromHwnd(hwnd)
        If ctl Is Nothing Then Return 0
        If msg = &HA1 AndAlso (wParam = 2 OrElse wParam = 11) Then
            Dim frm As Form = ctl.FindForm()
            If frm Is Nothing Then Return 0
            Dim startMouse As Point = Cursor.Position, startBounds As Rectangle = frm.Bounds
            While Control.MouseButtons = MouseButtons.Left AndAlso Not frm.IsDisposed
                Dim dx As Integer = Cursor.Position.X - startMouse.X, dy As Integer = Cursor.Position.Y - startMouse.Y
                If wParam = 2 Then
                    frm.Location = New Point(startBounds.X + dx, startBounds.Y + dy)
                Else
                    frm.Width = Math.Max(frm.MinimumSize.Width, startBounds.Width + dx)
                End If
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Return 0
        End If
        Dim m As Message = Message.Create(ctl.Handle, msg, New IntPtr(wParam), New IntPtr(lParam))
        Dim args As Object() = {m}
        GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ctl, args)
        Return CType(args(0), Message).Result.ToInt32()
    End Function

    ''' <summary>Lets the control that holds the mouse go of it.</summary>
    Public Sub ReleaseCapture()
        Dim f As Form = Form.ActiveForm
        If f Is Nothing Then Return
        Dim c As Control = f.GetChildAtPoint(f.PointToClient(Cursor.Position))
        If c IsNot Nothing Then c.Capture = False
    End Sub

    ''' <summary>hWndInsertAfter -1 puts the window on top, -2 takes it off; flags 1 and 2 keep size and place.</summary>
    Public Sub SetWindowPos(ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer)
        Dim frm As Form = TryCast(FromHwnd(hWnd), Form)
        If frm Is Nothing Then Return
        If hWndInsertAfter = -1 Then frm.TopMost = True
        If hWndInsertAfter = -2 Then frm.TopMost = False
        If (uFlags And 2) = 0 Then frm.Location = New Point(X, Y)
        If (uFlags And 1) = 0 Then frm.Size = New Size(cx, cy)
    End Sub

    Public Sub ShowWindow(ByVal hwnd As Integer, ByVal nCmdShow As Integer)
        Dim ctl As Control = FromHwnd(hwnd)
        If ctl Is Nothing Then Return
        Select Case nCmdShow
            Case SW_HIDE
                ctl.Visible = False
            Case SW_RESTORE
                Dim frm As Form = TryCast(ctl, Form)
                If frm IsNot Nothing AndAlso frm.WindowState = FormWindowState.Minimized Then frm.WindowState = FormWindowState.Normal
                ctl.Visible = True
            Case Else
                ctl.Visible = True
        End Select
    End Sub

    ' Activation is the window manager's, done later or (with none) not at all: a form brought to
    ' the front stays the foreground one until the active form changes.
    Private mFront As Form, mActiveThen As Form

    ''' <summary>The form brought to the front, the active form, or the one that holds the focus.</summary>
    Private Function ForegroundForm() As Form
        If mFront IsNot Nothing AndAlso Not mFront.IsDisposed AndAlso Form.ActiveForm Is mActiveThen Then Return mFront
        If Form.ActiveForm IsNot Nothing Then Return Form.ActiveForm
        For Each f As Form In Application.OpenForms
            If f.ContainsFocus Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>Whether a top-level X window holds one of this program's forms (a form's Handle is the X id of a window it holds).</summary>
    Private Function IsOwnWindow(ByVal window As Integer) As Boolean
        Return Application.OpenForms.Cast(Of Form).Any(Function(f) f.IsHandleCreated AndAlso X11.Desktop.TopLevel(f.Handle.ToInt32()) = window)
    End Function

    ''' <summary>The window of another program that has the keyboard focus (from the X server); 0 when this program's has it.</summary>
    Public Function OtherProgramsFocus() As Integer
        Dim w As Integer = X11.Desktop.FocusWindow()
        Return If(IsOwnWindow(w), 0, w)
    End Function

    ''' <summary>
    ''' The window of another program that has the focus, or, while this program's has it, the
    ''' highest one of another program on view: a window of this program that takes no focus, as
    ''' the screen keyboard, leaves the foreground there. With none, this program's foreground form.
    ''' </summary>
    Public Function GetForegroundWindow() As Integer
        Dim w As Integer = OtherProgramsFocus()
        If w = 0 Then w = X11.Desktop.Windows().FirstOrDefault(Function(x) Not IsOwnWindow(x))
        If w <> 0 Then Return w
        Dim f As Form = ForegroundForm()
        If f Is Nothing Then Return 0
        Return f.Handle.ToInt32()
    End Function

    ''' <summary>Brings a form of this program to the front, or gives the keyboard focus to another program's window.</summary>
    Public Sub SetForegroundWindow(ByVal hWnd As Integer)
        Dim frm As Form = TryCast(FromHwnd(hWnd), Form)
        If frm Is Nothing AndAlso hWnd <> 0 AndAlso hWnd <> -1 Then X11.Desktop.Focus(hWnd)
        If frm Is Nothing Then Return
        mFront = frm
        mActiveThen = Form.ActiveForm
        frm.Activate()
    End Sub

    ''' <summary>The control of the foreground form that has the focus.</summary>
    Private Function FocusedControl() As Control
        Dim c As Control = ForegroundForm()
        While TypeOf c Is ContainerControl AndAlso CType(c, ContainerControl).ActiveControl IsNot Nothing
            c = CType(c, ContainerControl).ActiveControl
        End While
        Return c
    End Function

    ''' <summary>
    ''' Shows a window (show does it) as Windows shows a tray balloon, without activation:
    ''' Mono gives the focus to every form it shows, so the control that held it gets it back (a
    ''' combo box with its selection: Mono's selects all its text when it gets the focus).
    ''' </summary>
    Public Sub ShowNoActivate(ByVal show As Action)
        Dim had As Control = FocusedControl(), box As ComboBox = TryCast(had, ComboBox)
        Dim start As Integer = If(box Is Nothing, 0, box.SelectionStart), length As Integer = If(box Is Nothing, 0, box.SelectionLength)
        show()
        If had IsNot Nothing Then had.Focus()
        If box IsNot Nothing Then box.Select(start, length)
    End Sub

    ''' <summary>Types the text into the text box or combo box that has the focus, at its caret.</summary>
    Private Sub TypeText(ByVal text As String)
        Dim c As Control = FocusedControl()
        If TypeOf c Is TextBoxBase Then
            CType(c, TextBoxBase).SelectedText = text
        ElseIf TypeOf c Is ComboBox Then
            CType(c, ComboBox).SelectedText = text
        End If
    End Sub

    ''' <summary>Ctrl+V: pastes the clipboard text into the focused text box; in another program's window, Ctrl+V is pressed through the X server.</summary>
    Public Sub SendPasteKey()
        If OtherProgramsFocus() <> 0 Then
            ' Mono sends the clipboard's new owner to the X server when it next looks for events:
            ' that is done first, so the other program asks this one for the text just put there.
            Application.DoEvents()
            X11.Desktop.PressKeys(Keys.ControlKey, Keys.V)
        ElseIf Clipboard.ContainsText() Then
            TypeText(Clipboard.GetText())
        End If
    End Sub

    ''' <summary>
    ''' Replays a key press (letters, digits, the number pad and the punctuation keys) into the
    ''' focused text box; a letter is a capital while Shift is held. In another program's window the
    ''' key itself is pressed, through the X server.
    ''' </summary>
    Public Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
        Dim k As Keys = CType(bVk, Keys)
        If OtherProgramsFocus() <> 0 Then
            X11.Desktop.PressKeys(k)
            Return
        End If
        Dim ch As String = Nothing
        If (k >= Keys.A AndAlso k <= Keys.Z) Then
            ch = ChrW(AscW("a"c) + k - Keys.A)
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then ch = ch.ToUpper()
        ElseIf k >= Keys.D0 AndAlso k <= Keys.D9 Then
            ch = ChrW(AscW("0"c) + k - Keys.D0)
        ElseIf k >= Keys.NumPad0 AndAlso k <= Keys.NumPad9 Then
            ch = ChrW(AscW("0"c) + k - Keys.NumPad0)
        Else
            Dim i As Integer = Array.IndexOf({Keys.Space, Keys.Multiply, Keys.Add, Keys.Subtract, Keys.Decimal, Keys.Divide,
                Keys.OemSemicolon, Keys.Oemplus, Keys.Oemcomma, Keys.OemMinus, Keys.OemPeriod, Keys.OemQuestion,
                Keys.Oemtilde, Keys.OemOpenBrackets, Keys.OemPipe, Keys.OemCloseBrackets, Keys.OemQuotes}, k)
            If i >= 0 Then ch = " *+-./;=,-./`[\]'".Substring(i, 1)
        End If
        If ch IsNot Nothing Then TypeText(ch)
    End Sub

    ''' <summary>The class of one of this program's windows: its .NET type.</summary>
    Public Function GetWindowClass(ByVal hWnd As Integer) As String
        Dim ctl As Control = FromHwnd(hWnd)
        If ctl Is Nothing Then Return ""
        Return ctl.GetType().FullName
    End Function

    ''' <summary>A text box that gets the focus leaves full-width input, so typed letters stay plain.</summary>
    Public Sub FixIME(ByVal hwnd As Integer)
        Dim frm As ContainerControl = TryCast(FromHwnd(hwnd), ContainerControl)
        If frm Is Nothing OrElse frm.ActiveControl Is Nothing Then Return
        If frm.ActiveControl.ImeMode = ImeMode.AlphaFull Then frm.ActiveControl.ImeMode = ImeMode.Alpha
    End Sub

    ''' <summary>
    ''' -1 when no other copy of the program with this window title runs, else the handle of its
    ''' window (in this process) or the other process's id. A copy records itself in a file in the
    ''' user's data folder, so each user has one copy: its process id and start time.
    ''' </summary>
    Public Function CheckRunOnce(ByVal className As String, ByVal windowTitle As String) As Integer
        For Each f As Form In Application.OpenForms
            If f.Text = windowTitle Then Return f.Handle.ToInt32()
        Next
        Dim me_ As Process = Process.GetCurrentProcess()
        Dim runFile As String = FrDataBase.FrDBConstants.myUserAppDataPath & "\Peldatia." & windowTitle.Trim() & ".run"
        Try
            Dim parts As String() = File.ReadAllText(runFile).Split(" "c)
            Dim other As Process = Process.GetProcessById(CInt(parts(0)))
            ' Start times read from another process differ a little from the process's own.
            If other.Id <> me_.Id AndAlso Math.Abs(other.StartTime.Ticks - CLng(parts(1))) < TimeSpan.TicksPerSecond * 2 Then Return other.Id
        Catch ex As Exception
        End Try
        Try
            File.WriteAllText(runFile, me_.Id & " " & me_.StartTime.Ticks)
        Catch ex As Exception
        End Try
        Return -1
    End Function
#End Region

End Module
