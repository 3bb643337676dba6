''' <summary>
''' m_bArray is shared state: the poll handler overwrites indexes 0 to 7 on every read, and the coil
''' buttons toggle from it.
''' </summary>
Public Class Form1
    '=======================================================================
    '用來儲存 8 個 Coil 的狀態, True 為 ON, False 為 OFF
    '=======================================================================
    Private m_bArray(8) As Boolean

    '=======================================================================
    'Form_Load 事件
    'Call InitialIzeModProS & AutoBitRead
    '=======================================================================
    Private Sub Form1_Load(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles MyBase.Load

        'Comport 與波特率設定,預設 9600
        ModProControl1.InitialIzeModProS()

        'Modbus 一讀一寫之功能函式

      '   address :關聯之 PLC Address, i.e. Slave Address         address = 1
      '    object :關聯之 PLC 參數偏移(起始)位置, i.e. Register    object = 1
      '      port :關聯之 Com Port                                   port = 24
      'read_byte :讀取之長度                                   read_byte = 8

        ModProControl1.AutoBitRead(1, 1, 24, 8)

    End Sub

    '=======================================================================
    '軟體自動讀取 M1500 ~ M1507 共 8 個 Coil 之狀態
    '=======================================================================
    Private Sub ModProControl1_BitDataReceived(ByVal e As ModProComponent.ModProEventArgs) Handles ModProControl1.BitDataReceived

        ' Only the first item of the list is used. An empty list raises an exception at l_list(0)
        ' before anything on the form is updated.
        Dim l_list As ArrayList
        l_list = e.GetDatas()

        'Label4 顯示目前 8 個 Coil 的總數值
        Label4.Text = l_list(0).ToString()

        Dim l_nData As Integer
        ' Convert.ToInt32 throws if the first item is not a number, so m_bArray and the check
        ' boxes then keep their last values.
        l_nData = Convert.ToInt32(l_list(0))
        'n 為列舉變數,是用來查表用的 Index,範圍 0 ~ 7.
        'l_nData 為 8 Bit 的二進位整數,表示 8 個 Coil 的目前狀態,
        'Bit 0 表示 M1500 的狀態, Bit 1 表示 M1501 ... Bit 7 表示 M1507.
        'Bit = 0 表示該 Coil 為 OFF, Bit = 1 表示該 Coil 為 ON.
        'l_nData 中的每一個 Bit 的狀態存入 m_bArray() 陣列中相對應的 index. 
        For n As Integer = 0 To 7
            ' Example: a value of 5 (binary 00000101) sets m_bArray(0) and m_bArray(2) to True and
            ' the other six to False. Only eight bits are tested, so any bit above bit 7 is
            ' ignored.
            If (l_nData And 1) = 1 Then
                m_bArray(n) = True          'Coil On
            Else
                m_bArray(n) = False         'Coil Off
            End If
            ' Shifting right moves the next coil's bit into bit 0 for the test above.
            l_nData = l_nData >> 1
        Next

        'Form1 畫面上顯示所對照的 Coil 狀態 (On/Off)
        CheckBox1.Checked = m_bArray(7)    '對應 PLC Coil M1507
        ' The check boxes are filled from bit 7 down to bit 0, so the row reads left to right like
        ' the binary form of the value in Label4, with the highest bit first.
        CheckBox2.Checked = m_bArray(6)    '對應 PLC Coil M1506
        CheckBox3.Checked = m_bArray(5)    '對應 PLC Coil M1505
        CheckBox4.Checked = m_bArray(4)    '對應 PLC Coil M1504
        CheckBox5.Checked = m_bArray(3)    '對應 PLC Coil M1503
        CheckBox6.Checked = m_bArray(2)    '對應 PLC Coil M1502
        CheckBox7.Checked = m_bArray(1)    '對應 PLC Coil M1501
        CheckBox8.Checked = m_bArray(0)    '對應 PLC Coil M1500
    End Sub

    '=======================================================================
    'Exit 按鈕
    '結束程式執行
    '=======================================================================
    Private Sub Button9_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) Handles Button9.Click

        'ModBus 關閉與釋放資源
        ModProControl1.Close()

        ' ModProControl1.Close runs first, so the connection is closed before the application is
        ' told to exit.
        Application.Exit()
    End Sub

    '=======================================================================
    '目前狀態對照 M1500 ~ M1507 共 8 個 Coil ON/OFF 之按鈕
    'Parameter
    '       slaveaddress : 關聯之 PLC Address, i.e. Slave Address
    'referenceregister : 關聯之 PLC 參數偏移(起始)位置, i.e. Register
    '    blackicolcoilno : 關聯之 Coil No. 偏移位置 ,共有 16 個位置 (0 ~ F)
    '       bEnable : True 表示 ON; False 表示 OFF
    '=======================================================================
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index F (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "F") = BIT 7 (MSB) = M1507

        ModProControl1.ManualBitWrite(2, 1, 31, Not m_bArray(7))
    End Sub

    ''' <summary>
    ''' Like every coil button, this writes the opposite of the last polled state, so a click made
    ''' before the first poll arrives writes ON, because m_bArray starts all False.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index E (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "E") = BIT 6 = M1506

        ModProControl1.ManualBitWrite(2, 1, 30, Not m_bArray(6))
    End Sub

    ''' <summary>
    ''' The coil number passed is 24 plus the bit index, so 29 drives bit 5. The buttons run from
    ''' bit 7 on the left to bit 0 on the right, under the matching check boxes.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index D (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "D") = BIT 5 = M1505

        ModProControl1.ManualBitWrite(2, 1, 29, Not m_bArray(5))
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index C (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "C") = BIT 4 = M1504

        ModProControl1.ManualBitWrite(2, 1, 28, Not m_bArray(4))
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index B (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "B") = BIT 3 = M1503

        ModProControl1.ManualBitWrite(2, 1, 27, Not m_bArray(3))
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index A (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "A") = BIT 2 = M1502

        ModProControl1.ManualBitWrite(2, 1, 26, Not m_bArray(2))
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index 9 (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "9") = BIT 1 = M1501

        ModProControl1.ManualBitWrite(2, 1, 25, Not m_bArray(1))
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        'Slave Address = 2
        'Register Offset = 1, 對應 Block Index 8 (Hex)
        'bEnable = m_bArray(SLAVE ADDR 2 的 BLOCK INDEX "8") = BIT 0 (LSB) = M1500

        ModProControl1.ManualBitWrite(2, 1, 24, Not m_bArray(0))
    End Sub

    Private Sub ModProControl1_RecvError(ByVal e As ModProComponent.ModProEventArgs) Handles ModProControl1.RecvError
    End Sub
End Class
