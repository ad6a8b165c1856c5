Module Module2
    Public Const INP As Int16 = 0
    Public Const OUTP As Int16 = 1

    '********Define Limits*********
    Public Const MAX_CONNS As Int16 = 20           '20 GPRS Serial ports
    Public Const MAX_CMDS As Int16 = 50
    Public Const MAX_DTS As Int16 = 3              'Digital Meters
    Public Const MAX_REGS As Int16 = 115           'Hold & Input Regs
    Public Const MAX_INREGS As Int32 = MAX_REGS    'Input Status
    Public Const MAXSTATUS As Int16 = 0            'Status Factors
    Public Const MAXBUF As Int16 = 400             'Max Ser Buffer
    Public Const MAX_OD_PULSE As Int16 = 10

    Enum ReturnType
        NOERROR = 0
        TIMEOUT = 1
    End Enum

    '********Modbus Declarations*********
    Public RxStartReg, RxRTUAddr, RxModFunc, RxNoOfRegs As Integer
    Public CoilStatus(MAX_INREGS) As Byte
    Public InputStatus(MAX_INREGS) As Integer
    Public InputRegs(MAX_INREGS) As Integer
    Public HoldRegs(MAX_REGS) As Integer
    Public CRCHi, CRCLo As Int16
    Public CRCH(255) As Int16
    Public CRCL(255) As Int16
    Public InBuf(MAXBUF) As Int16
    Public OutBuf(MAXBUF) As Byte
    Public lwd32 As Int32
    Public lwd10 As Integer
    Public stage As Int16
    Public gMsg As String
    Public reg30 As Integer

    '********Output Status**********
    Function coil_modbus(Index As Int16) As Byte
        coil_modbus = CoilStatus(Index)
    End Function

    Sub SerialOut(iNumCh As Int16)
        On Error Resume Next
        Dim k As Int16
        Dim x, strdisp As String

        gMsg = ""
        strdisp = ""
        x = ""

        For k = 0 To iNumCh
            x = x + Chr(OutBuf(k))
            strdisp = strdisp & "[" & IIf(OutBuf(k) < 16, "0", "") & Hex(OutBuf(k)) & "]"
        Next k

        If frmMain.SerialPort1.IsOpen Then
            frmMain.SerialPort1.Write(OutBuf, 0, iNumCh + 1)
        End If
    End Sub

    Function CRC16(ind As Int16, Datalen As Int16, direction As Int16) As Integer
        If CRCH(1) = 0 Then
            InitArrays()
        End If
        Dim I, K As Int16
        Dim TwoBytes As Int32

        CRCHi = 255
        CRCLo = 255
        For I = 0 To Datalen - 1
            If direction = INP Then
                K = CRCHi Xor InBuf(I)
            Else
                K = CRCHi Xor OutBuf(I)
            End If
            K = K And 255
            CRCHi = CRCLo Xor CRCH(K)
            CRCHi = CRCHi And 255
            CRCLo = CRCL(K)
        Next I
        TwoBytes = CRCHi And 255
        TwoBytes = TwoBytes * 256
        TwoBytes = TwoBytes + (CRCLo And 255)
        Return TwoBytes
    End Function

    Sub InitArrays()
        CRCH(0) = 0
        CRCH(1) = 193
        CRCH(2) = 129
        CRCH(3) = 64
        CRCH(4) = 1
        CRCH(5) = 192
        CRCH(6) = 128
        CRCH(7) = 65
        CRCH(8) = 1
        CRCH(9) = 192
        CRCH(10) = 128
        CRCH(11) = 65
        CRCH(12) = 0
        CRCH(13) = 193
        CRCH(14) = 129
        CRCH(15) = 64
        CRCH(16) = 1
        CRCH(17) = 192
        CRCH(18) = 128
        CRCH(19) = 65
        CRCH(20) = 0
        CRCH(21) = 193
        CRCH(22) = 129
        CRCH(23) = 64
        CRCH(24) = 0
        CRCH(25) = 193
        CRCH(26) = 129
        CRCH(27) = 64
        CRCH(28) = 1
        CRCH(29) = 192
        CRCH(30) = 128
        CRCH(31) = 65
        CRCH(32) = 1
        CRCH(33) = 192
        CRCH(34) = 128
        CRCH(35) = 65
        CRCH(36) = 0
        CRCH(37) = 193
        CRCH(38) = 129
        CRCH(39) = 64
        CRCH(40) = 0
        CRCH(41) = 193
        CRCH(42) = 129
        CRCH(43) = 64
        CRCH(44) = 1
        CRCH(45) = 192
        CRCH(46) = 128
        CRCH(47) = 65
        CRCH(48) = 0
        CRCH(49) = 193
        CRCH(50) = 129
        CRCH(51) = 64
        CRCH(52) = 1
        CRCH(53) = 192
        CRCH(54) = 128
        CRCH(55) = 65
        CRCH(56) = 1
        CRCH(57) = 192
        CRCH(58) = 128
        CRCH(59) = 65
        CRCH(60) = 0
        CRCH(61) = 193
        CRCH(62) = 129
        CRCH(63) = 64
        CRCH(64) = 1
        CRCH(65) = 192
        CRCH(66) = 128
        CRCH(67) = 65
        CRCH(68) = 0
        CRCH(69) = 193
        CRCH(70) = 129
        CRCH(71) = 64
        CRCH(72) = 0
        CRCH(73) = 193
        CRCH(74) = 129
        CRCH(75) = 64
        CRCH(76) = 1
        CRCH(77) = 192
        CRCH(78) = 128
        CRCH(79) = 65
        CRCH(80) = 0
        CRCH(81) = 193
        CRCH(82) = 129
        CRCH(83) = 64
        CRCH(84) = 1
        CRCH(85) = 192
        CRCH(86) = 128
        CRCH(87) = 65
        CRCH(88) = 1
        CRCH(89) = 192
        CRCH(90) = 128
        CRCH(91) = 65
        CRCH(92) = 0
        CRCH(93) = 193
        CRCH(94) = 129
        CRCH(95) = 64
        CRCH(96) = 0
        CRCH(97) = 193
        CRCH(98) = 129
        CRCH(99) = 64
        CRCH(100) = 1
        CRCH(101) = 192
        CRCH(102) = 128
        CRCH(103) = 65
        CRCH(104) = 1
        CRCH(105) = 192
        CRCH(106) = 128
        CRCH(107) = 65
        CRCH(108) = 0
        CRCH(109) = 193
        CRCH(110) = 129
        CRCH(111) = 64
        CRCH(112) = 1
        CRCH(113) = 192
        CRCH(114) = 128
        CRCH(115) = 65
        CRCH(116) = 0
        CRCH(117) = 193
        CRCH(118) = 129
        CRCH(119) = 64
        CRCH(120) = 0
        CRCH(121) = 193
        CRCH(122) = 129
        CRCH(123) = 64
        CRCH(124) = 1
        CRCH(125) = 192
        CRCH(126) = 128
        CRCH(127) = 65
        CRCH(128) = 1
        CRCH(129) = 192
        CRCH(130) = 128
        CRCH(131) = 65
        CRCH(132) = 0
        CRCH(133) = 193
        CRCH(134) = 129
        CRCH(135) = 64
        CRCH(136) = 0
        CRCH(137) = 193
        CRCH(138) = 129
        CRCH(139) = 64
        CRCH(140) = 1
        CRCH(141) = 192
        CRCH(142) = 128
        CRCH(143) = 65
        CRCH(144) = 0
        CRCH(145) = 193
        CRCH(146) = 129
        CRCH(147) = 64
        CRCH(148) = 1
        CRCH(149) = 192
        CRCH(150) = 128
        CRCH(151) = 65
        CRCH(152) = 1
        CRCH(153) = 192
        CRCH(154) = 128
        CRCH(155) = 65
        CRCH(156) = 0
        CRCH(157) = 193
        CRCH(158) = 129
        CRCH(159) = 64
        CRCH(160) = 0
        CRCH(161) = 193
        CRCH(162) = 129
        CRCH(163) = 64
        CRCH(164) = 1
        CRCH(165) = 192
        CRCH(166) = 128
        CRCH(167) = 65
        CRCH(168) = 1
        CRCH(169) = 192
        CRCH(170) = 128
        CRCH(171) = 65
        CRCH(172) = 0
        CRCH(173) = 193
        CRCH(174) = 129
        CRCH(175) = 64
        CRCH(176) = 1
        CRCH(177) = 192
        CRCH(178) = 128
        CRCH(179) = 65
        CRCH(180) = 0
        CRCH(181) = 193
        CRCH(182) = 129
        CRCH(183) = 64
        CRCH(184) = 0
        CRCH(185) = 193
        CRCH(186) = 129
        CRCH(187) = 64
        CRCH(188) = 1
        CRCH(189) = 192
        CRCH(190) = 128
        CRCH(191) = 65
        CRCH(192) = 0
        CRCH(193) = 193
        CRCH(194) = 129
        CRCH(195) = 64
        CRCH(196) = 1
        CRCH(197) = 192
        CRCH(198) = 128
        CRCH(199) = 65
        CRCH(200) = 1
        CRCH(201) = 192
        CRCH(202) = 128
        CRCH(203) = 65
        CRCH(204) = 0
        CRCH(205) = 193
        CRCH(206) = 129
        CRCH(207) = 64
        CRCH(208) = 1
        CRCH(209) = 192
        CRCH(210) = 128
        CRCH(211) = 65
        CRCH(212) = 0
        CRCH(213) = 193
        CRCH(214) = 129
        CRCH(215) = 64
        CRCH(216) = 0
        CRCH(217) = 193
        CRCH(218) = 129
        CRCH(219) = 64
        CRCH(220) = 1
        CRCH(221) = 192
        CRCH(222) = 128
        CRCH(223) = 65
        CRCH(224) = 1
        CRCH(225) = 192
        CRCH(226) = 128
        CRCH(227) = 65
        CRCH(228) = 0
        CRCH(229) = 193
        CRCH(230) = 129
        CRCH(231) = 64
        CRCH(232) = 0
        CRCH(233) = 193
        CRCH(234) = 129
        CRCH(235) = 64
        CRCH(236) = 1
        CRCH(237) = 192
        CRCH(238) = 128
        CRCH(239) = 65
        CRCH(240) = 0
        CRCH(241) = 193
        CRCH(242) = 129
        CRCH(243) = 64
        CRCH(244) = 1
        CRCH(245) = 192
        CRCH(246) = 128
        CRCH(247) = 65
        CRCH(248) = 1
        CRCH(249) = 192
        CRCH(250) = 128
        CRCH(251) = 65
        CRCH(252) = 0
        CRCH(253) = 193
        CRCH(254) = 129
        CRCH(255) = 64

        CRCL(0) = 0
        CRCL(1) = 192
        CRCL(2) = 193
        CRCL(3) = 1
        CRCL(4) = 195
        CRCL(5) = 3
        CRCL(6) = 2
        CRCL(7) = 194
        CRCL(8) = 198
        CRCL(9) = 6
        CRCL(10) = 7
        CRCL(11) = 199
        CRCL(12) = 5
        CRCL(13) = 197
        CRCL(14) = 196
        CRCL(15) = 4
        CRCL(16) = 204
        CRCL(17) = 12
        CRCL(18) = 13
        CRCL(19) = 205
        CRCL(20) = 15
        CRCL(21) = 207
        CRCL(22) = 206
        CRCL(23) = 14
        CRCL(24) = 10
        CRCL(25) = 202
        CRCL(26) = 203
        CRCL(27) = 11
        CRCL(28) = 201
        CRCL(29) = 9
        CRCL(30) = 8
        CRCL(31) = 200
        CRCL(32) = 216
        CRCL(33) = 24
        CRCL(34) = 25
        CRCL(35) = 217
        CRCL(36) = 27
        CRCL(37) = 219
        CRCL(38) = 218
        CRCL(39) = 26
        CRCL(40) = 30
        CRCL(41) = 222
        CRCL(42) = 223
        CRCL(43) = 31
        CRCL(44) = 221
        CRCL(45) = 29
        CRCL(46) = 28
        CRCL(47) = 220
        CRCL(48) = 20
        CRCL(49) = 212
        CRCL(50) = 213
        CRCL(51) = 21
        CRCL(52) = 215
        CRCL(53) = 23
        CRCL(54) = 22
        CRCL(55) = 214
        CRCL(56) = 210
        CRCL(57) = 18
        CRCL(58) = 19
        CRCL(59) = 211
        CRCL(60) = 17
        CRCL(61) = 209
        CRCL(62) = 208
        CRCL(63) = 16
        CRCL(64) = 240
        CRCL(65) = 48
        CRCL(66) = 49
        CRCL(67) = 241
        CRCL(68) = 51
        CRCL(69) = 243
        CRCL(70) = 242
        CRCL(71) = 50
        CRCL(72) = 54
        CRCL(73) = 246
        CRCL(74) = 247
        CRCL(75) = 55
        CRCL(76) = 245
        CRCL(77) = 53
        CRCL(78) = 52
        CRCL(79) = 244
        CRCL(80) = 60
        CRCL(81) = 252
        CRCL(82) = 253
        CRCL(83) = 61
        CRCL(84) = 255
        CRCL(85) = 63
        CRCL(86) = 62
        CRCL(87) = 254
        CRCL(88) = 250
        CRCL(89) = 58
        CRCL(90) = 59
        CRCL(91) = 251
        CRCL(92) = 57
        CRCL(93) = 249
        CRCL(94) = 248
        CRCL(95) = 56
        CRCL(96) = 40
        CRCL(97) = 232
        CRCL(98) = 233
        CRCL(99) = 41
        CRCL(100) = 235
        CRCL(101) = 43
        CRCL(102) = 42
        CRCL(103) = 234
        CRCL(104) = 238
        CRCL(105) = 46
        CRCL(106) = 47
        CRCL(107) = 239
        CRCL(108) = 45
        CRCL(109) = 237
        CRCL(110) = 236
        CRCL(111) = 44
        CRCL(112) = 228
        CRCL(113) = 36
        CRCL(114) = 37
        CRCL(115) = 229
        CRCL(116) = 39
        CRCL(117) = 231
        CRCL(118) = 230
        CRCL(119) = 38
        CRCL(120) = 34
        CRCL(121) = 226
        CRCL(122) = 227
        CRCL(123) = 35
        CRCL(124) = 225
        CRCL(125) = 33
        CRCL(126) = 32
        CRCL(127) = 224
        CRCL(128) = 160
        CRCL(129) = 96
        CRCL(130) = 97
        CRCL(131) = 161
        CRCL(132) = 99
        CRCL(133) = 163
        CRCL(134) = 162
        CRCL(135) = 98
        CRCL(136) = 102
        CRCL(137) = 166
        CRCL(138) = 167
        CRCL(139) = 103
        CRCL(140) = 165
        CRCL(141) = 101
        CRCL(142) = 100
        CRCL(143) = 164
        CRCL(144) = 108
        CRCL(145) = 172
        CRCL(146) = 173
        CRCL(147) = 109
        CRCL(148) = 175
        CRCL(149) = 111
        CRCL(150) = 110
        CRCL(151) = 174
        CRCL(152) = 170
        CRCL(153) = 106
        CRCL(154) = 107
        CRCL(155) = 171
        CRCL(156) = 105
        CRCL(157) = 169
        CRCL(158) = 168
        CRCL(159) = 104
        CRCL(160) = 120
        CRCL(161) = 184
        CRCL(162) = 185
        CRCL(163) = 121
        CRCL(164) = 187
        CRCL(165) = 123
        CRCL(166) = 122
        CRCL(167) = 186
        CRCL(168) = 190
        CRCL(169) = 126
        CRCL(170) = 127
        CRCL(171) = 191
        CRCL(172) = 125
        CRCL(173) = 189
        CRCL(174) = 188
        CRCL(175) = 124
        CRCL(176) = 180
        CRCL(177) = 116
        CRCL(178) = 117
        CRCL(179) = 181
        CRCL(180) = 119
        CRCL(181) = 183
        CRCL(182) = 182
        CRCL(183) = 118
        CRCL(184) = 114
        CRCL(185) = 178
        CRCL(186) = 179
        CRCL(187) = 115
        CRCL(188) = 177
        CRCL(189) = 113
        CRCL(190) = 112
        CRCL(191) = 176
        CRCL(192) = 80
        CRCL(193) = 144
        CRCL(194) = 145
        CRCL(195) = 81
        CRCL(196) = 147
        CRCL(197) = 83
        CRCL(198) = 82
        CRCL(199) = 146
        CRCL(200) = 150
        CRCL(201) = 86
        CRCL(202) = 87
        CRCL(203) = 151
        CRCL(204) = 85
        CRCL(205) = 149
        CRCL(206) = 148
        CRCL(207) = 84
        CRCL(208) = 156
        CRCL(209) = 92
        CRCL(210) = 93
        CRCL(211) = 157
        CRCL(212) = 95
        CRCL(213) = 159
        CRCL(214) = 158
        CRCL(215) = 94
        CRCL(216) = 90
        CRCL(217) = 154
        CRCL(218) = 155
        CRCL(219) = 91
        CRCL(220) = 153
        CRCL(221) = 89
        CRCL(222) = 88
        CRCL(223) = 152
        CRCL(224) = 136
        CRCL(225) = 72
        CRCL(226) = 73
        CRCL(227) = 137
        CRCL(228) = 75
        CRCL(229) = 139
        CRCL(230) = 138
        CRCL(231) = 74
        CRCL(232) = 78
        CRCL(233) = 142
        CRCL(234) = 143
        CRCL(235) = 79
        CRCL(236) = 141
        CRCL(237) = 77
        CRCL(238) = 76
        CRCL(239) = 140
        CRCL(240) = 68
        CRCL(241) = 132
        CRCL(242) = 133
        CRCL(243) = 69
        CRCL(244) = 135
        CRCL(245) = 71
        CRCL(246) = 70
        CRCL(247) = 134
        CRCL(248) = 130
        CRCL(249) = 66
        CRCL(250) = 67
        CRCL(251) = 131
        CRCL(252) = 65
        CRCL(253) = 129
        CRCL(254) = 128
        CRCL(255) = 64
    End Sub

    '********   Write Holding Register to Modbus Device ********
    Sub WriteHoldReg_Modbus(RTUAddr As Int16, StartReg As Int16, lReg As Integer)
        RxStartReg = StartReg
        RxModFunc = 6
        RxRTUAddr = RTUAddr
        RxNoOfRegs = 1
        StartReg = StartReg - 1
        OutBuf(0) = RTUAddr
        OutBuf(1) = 6                               'Modbus code
        OutBuf(2) = StartReg \ 256                  'HiByte of Register
        OutBuf(3) = StartReg Mod 256                'LoByte of Register
        lReg = lReg And 65535
        OutBuf(4) = lReg \ 256                      'HiByte of value
        OutBuf(5) = lReg Mod 256
        CRC16(1, 6, OUTP)
        OutBuf(6) = CRCHi
        OutBuf(7) = CRCLo
        SerialOut(7)
    End Sub
    Sub WriteHoldRegs_Modbus(RTUAddr As Int16, StartReg As Int16, NoOfRegs As Int16)
        '----------------------------------------------------------------------------------------
        'writing multiple holding registers using function code 16 with CRC at end of packet
        '----------------------------------------------------------------------------------------
        RxStartReg = StartReg
        RxModFunc = 16
        RxRTUAddr = RTUAddr
        RxNoOfRegs = NoOfRegs
        Dim m As Int16
        Dim iCount As Int16
        OutBuf(0) = RTUAddr                         'rtu address
        OutBuf(1) = RxModFunc                       'function code = 16
        OutBuf(2) = StartReg \ 256                  'hi order byte of start register
        OutBuf(3) = StartReg Mod 256                'lo order byte of start register
        OutBuf(4) = NoOfRegs \ 256                  'hi order byte of number of reg to write
        OutBuf(5) = NoOfRegs Mod 256                'lo order byte of number of reg to write
        OutBuf(6) = NoOfRegs * 2                    'number of bytes to follow
        iCount = 7
        For m = StartReg To StartReg + NoOfRegs - 1
            OutBuf(iCount) = HoldRegs(m) \ 256
            OutBuf(iCount + 1) = HoldRegs(m) Mod 256
            iCount = iCount + 2
        Next m
        CRC16(1, iCount, OUTP)
        OutBuf(iCount) = CRCHi
        OutBuf(iCount + 1) = CRCLo
        SerialOut(iCount + 1)      'no of data bytes
    End Sub
    Sub WriteCoil_Modbus(RTUAddr As Int16, StartReg As Int16, State As Int16)
        If (State) Then State = 255
        RxStartReg = StartReg
        RxModFunc = 5
        RxRTUAddr = RTUAddr
        RxNoOfRegs = 1
        StartReg = StartReg - 1
        OutBuf(0) = RTUAddr
        OutBuf(1) = 5                               'coil function
        OutBuf(2) = StartReg \ 256                  'HiByte of Register
        OutBuf(3) = StartReg Mod 256                'LoByte of Register
        OutBuf(4) = State                           'Coil state
        OutBuf(5) = 0
        CRC16(1, 6, OUTP)                           'calc crc of rtu + func code + 4 data bytes
        OutBuf(6) = CRCHi
        OutBuf(7) = CRCLo
        SerialOut(7)
    End Sub

    Sub WriteCoils_Modbus(modbus_rtu_address As Byte, modbus_first_coil As Int16, ByRef length As Int16, ByRef coils() As Byte)
        '----------------------------------------------------------------------------------------
        'writing multiple coils (length) using function code 15 with CRC at end of packet
        '----------------------------------------------------------------------------------------
        Dim ii As Int16
        Dim J As Byte
        Dim k As Int16
        Dim m As Int16
        Dim no_of_bytes As Int16

        no_of_bytes = length - 1
        RxStartReg = modbus_first_coil        'used when updating holding registers with responses
        RxModFunc = 15
        RxRTUAddr = modbus_rtu_address
        RxNoOfRegs = no_of_bytes
        OutBuf(0) = modbus_rtu_address                          'get rtu address
        OutBuf(1) = 15                                          'function code = 15
        OutBuf(2) = modbus_first_coil \ 256                     'hi order byte of start register
        OutBuf(3) = modbus_first_coil Mod 256                   'lo order byte of start register
        OutBuf(4) = length \ 256                                'hi order byte of number of coils to write
        OutBuf(5) = length Mod 256                              'lo order byte of number of coils to write
        OutBuf(6) = no_of_bytes \ 8 + 1                         'number of additional bytes to follow
        k = 7                                                   'buffer index for more bytes
        m = 8
        For ii = 1 To no_of_bytes \ 8 + 1
            OutBuf(k) = 0                                       'zero byte in transmit buffer
            For J = 0 To 7
                OutBuf(k) = OutBuf(k) * 2                       'shift prior coil sums by one bit
                m = m - 1
                If m <= no_of_bytes Then                        'ensure index within range
                    If (Not (coils(m) = 0)) Then
                        OutBuf(k) = OutBuf(k) + 1
                    End If
                End If
            Next
            k = k + 1
            m = m + 16
        Next
        CRC16(0, k, OUTP)
        OutBuf(k) = CRCHi
        k = k + 1
        OutBuf(k) = CRCLo
        SerialOut(k)
    End Sub

    '***********************Read from Modbus device*********************************

    '********   Read Coils from Modbus ********
    Sub ReadCoils_Modbus(ByVal RTUAddr As Byte, ByVal first_coil As Int16, ByVal number_of_coils As Int16)
        RxStartReg = first_coil
        RxModFunc = 1
        RxRTUAddr = RTUAddr
        RxNoOfRegs = number_of_coils
        '--------------------------------------------------
        'gets the state of coils status array from device
        '--------------------------------------------------
        OutBuf(0) = RTUAddr                                         'rtu address
        OutBuf(1) = 1                                               'function code = 1
        OutBuf(2) = first_coil \ 256                                'hi order byte of start register
        OutBuf(3) = first_coil Mod 256                              'lo order byte of start register
        OutBuf(4) = number_of_coils \ 256                           'hi order byte of number of coils to read
        OutBuf(5) = number_of_coils Mod 256                         'lo order byte of number of coils to read
        CRC16(0, 6, OUTP)                                           'calc crc of rtu + func code + 4 data bytes
        OutBuf(6) = CRCHi
        OutBuf(7) = CRCLo
        SerialOut(7)
    End Sub

    '********   Read Holding Regs from Modbus Device ********
    Sub ReadHoldRegs_Modbus(RTUAddr As Int16, StartReg As Int16, NoOfRegs As Int16)
        RxStartReg = StartReg
        RxModFunc = 3
        RxRTUAddr = RTUAddr
        RxNoOfRegs = NoOfRegs
        OutBuf(0) = RTUAddr                                      'rtu address
        OutBuf(1) = 3                                            'function code 3
        OutBuf(2) = StartReg \ 256                               'hi order byte of start register
        OutBuf(3) = StartReg Mod 256                             'lo order byte of start register
        OutBuf(4) = NoOfRegs \ 256                               'hi order byte of number of reg to Read
        OutBuf(5) = NoOfRegs Mod 256                             'lo order byte of number of reg to Read
        CRC16(0, 6, OUTP)                                        'calc crc of rtu + func code + 4 data bytes
        OutBuf(6) = CRCHi
        OutBuf(7) = CRCLo
        SerialOut(7)
    End Sub

    Sub ReadInputRegs_Modbus(RTUAddr As Int16, StartReg As Integer, NoOfRegs As Int16)
        RxStartReg = StartReg
        RxModFunc = 4
        RxRTUAddr = RTUAddr
        RxNoOfRegs = NoOfRegs
        OutBuf(0) = RTUAddr                                      'rtu address
        OutBuf(1) = 4                                            'modbus function code
        OutBuf(2) = StartReg \ 256                               'hi order byte of start register
        OutBuf(3) = StartReg Mod 256                             'lo order byte of start register
        OutBuf(4) = NoOfRegs \ 256                               'hi order byte of number of reg to Read
        OutBuf(5) = NoOfRegs Mod 256                             'lo order byte of number of reg to Read
        CRC16(0, 6, OUTP)                                        'calc crc of rtu + func code + 4 data bytes
        OutBuf(6) = CRCHi
        OutBuf(7) = CRCLo
        SerialOut(7)
    End Sub

    Sub ReadInputStatus_Modbus(Index As Int16, RTUAddr As Int16, StartReg As Int16, NoOfRegs As Int16)
        RxStartReg = StartReg
        RxModFunc = 2                                           'reading bits in discrete regs
        RxRTUAddr = RTUAddr
        RxNoOfRegs = NoOfRegs
        '------------------------------------------------------------------------------------
        'gets the state of the digital inputs in a device and loads them into input_status
        '------------------------------------------------------------------------------------
        StartReg = StartReg - 1
        OutBuf(0) = RTUAddr                                     'rtu address
        OutBuf(1) = 2                                           'function code 2
        OutBuf(2) = StartReg \ 256                              'hi order byte of start register
        OutBuf(3) = StartReg Mod 256                            'lo order byte of start register
        OutBuf(4) = NoOfRegs \ 256                              'hi order byte of number of reg to read
        OutBuf(5) = NoOfRegs Mod 256                            'lo order byte of number of reg to read
        CRC16(Index, 6, OUTP)                                   'calc crc of rtu + func code + 4 data bytes
        OutBuf(6) = CRCHi
        OutBuf(7) = CRCLo
        SerialOut(7)
    End Sub

    Function OldReadComPort_Modbus(Index As Int16, iRTU As Int16) As Int16
        'Port is global configured at Startup
        Static stage As Int16
        Static ModF As Int16
        Static MoreBytes As Int16
        Dim bTmp As Byte
        Dim MoreBits As Int16
        Dim GotReply As Int16
        MoreBits = 0

        GotReply = 0
        If frmMain.SerialPort1.IsOpen Then
            While frmMain.SerialPort1.BytesToRead > 0
                bTmp = frmMain.SerialPort1.ReadByte()
                MoreBits = -1
                '---------------------------------------
                'if first byte in buffer then check if
                'it equals the rtu address on the line
                '---------------------------------------
                If stage = 0 Then
                    ModF = 0
                    If bTmp = iRTU Then                 'found modbus device
                        InBuf(stage) = bTmp
                    Else                                'else flag still looking
                        MoreBits = 0
                    End If
                End If
                '----------------------------------------------------------------------------
                'if stage is 1 then check to see if function code supported by this driver
                '----------------------------------------------------------------------------
                If stage = 1 Then
                    Select Case bTmp
                        Case 1, 2, 3, 4, 5, 6, 15, 16               'support of write and read commands
                            InBuf(stage) = bTmp
                            ModF = bTmp
                        Case Else                                   'function code not supported
                            stage = 0
                            MoreBits = 0
                    End Select
                End If
                '------------------------------------------------------------------------
                'if packet stage is 2 then look for no of databytes to expect in reply
                '------------------------------------------------------------------------
                If stage = 2 Then
                    Select Case ModF
                        Case 1, 2                                       'read coil states
                            InBuf(stage) = bTmp
                            MoreBytes = bTmp + 5
                        Case 3, 4                                       'read registers
                            InBuf(stage) = bTmp
                            MoreBytes = bTmp + 5
                        Case 5, 6                                       'write single register
                            InBuf(stage) = bTmp
                            MoreBytes = 8
                        Case 15, 16                                     'write multiple registers
                            InBuf(stage) = bTmp
                            MoreBytes = 8
                        Case Else
                            stage = 0
                            MoreBits = 0
                    End Select
                End If
                '-------------------------------------------------------------------
                'for responses with more than 8 data bytes reads the rest of them
                '-------------------------------------------------------------------
                If stage > 2 Then
                    InBuf(stage) = bTmp
                End If

                If stage = MoreBytes - 1 Then                    'all bytes now read in
                    CRC16(1, MoreBytes - 2, INP)                        'calc crc of received bytes
                    If ((CRCHi = InBuf(stage - 1)) And (CRCLo = InBuf(stage))) Then
                        StoreReadings_Modbus()          'crc confirmed, got reply with good data
                        GotReply = 1
                    Else                                            'crc not confirmed, reset
                        GotReply = 0
                    End If
                    stage = 0
                    MoreBits = 0
                End If
                If MoreBits = -1 Then stage = stage + 1          'more bits in this buffer, increase b count by 1
            End While
        End If
        Return GotReply
    End Function

    '***************Store Readings from Modbus***********************************************

    Sub StoreReadings_Modbus()
        'this function should only be called if a complete response has been received
        'verifies the format of the reply, and if good format, stores value in readings array
        Dim bytes_of_data As Int16
        Dim the_rtu As Int16
        Dim the_function_code As Int16
        Dim counter As Int16
        Dim start_byte As Int16
        Dim k As Int16
        Dim init_reg As Integer

        the_rtu = InBuf(0)
        the_function_code = InBuf(1)
        '------------------------------------------------
        'ignore replies that do not match the request
        '------------------------------------------------
        If Not (the_rtu = RxRTUAddr) Or Not (the_function_code = RxModFunc) Then
            Exit Sub
        End If
        '----------------------------------------------
        'if function code = 1 then we want coil status
        '----------------------------------------------
        If the_function_code = 1 Or the_function_code = 2 Then
            bytes_of_data = InBuf(2)
            '------------------------------------------------------------------------
            'ensure number of bytes of data is consistent with original request
            '------------------------------------------------------------------------
            If Not (bytes_of_data = (RxNoOfRegs - 1) \ 8 + 1) Then
                MsgBox("Unexpected response")                   'ERROR
                Exit Sub
            End If
            Dim shift_value, indx As Int16
            For k = 0 To bytes_of_data
                For indx = 0 To 7
                    shift_value = 2 ^ indx
                    If (k * 8) + indx < RxNoOfRegs Then
                        If the_function_code = 2 Then
                            InputStatus(RxStartReg + (k * 8) + indx) = IIf(InBuf(3 + k) And shift_value, 1, 0)
                        ElseIf (InBuf(3 + k) And shift_value) Then
                            CoilStatus(RxStartReg + (k * 8) + indx) = 1
                        Else
                            CoilStatus(RxStartReg + (k * 8) + indx) = 0
                        End If
                    End If
                Next
            Next
        End If
        '----------------------------------------------------
        'if function code = 3 then save value from response
        '----------------------------------------------------
        If the_function_code = 3 Then
            bytes_of_data = InBuf(2)                         'get # of data bytes in response
            counter = bytes_of_data \ 2                      'get # regs returned, 2 bytes/reg
            '------------------------------------------------------------------------
            'ensure number of bytes of data is consistent with original request
            '------------------------------------------------------------------------
            If Not (counter = RxNoOfRegs) Then
                Exit Sub
            End If
            start_byte = 3
            init_reg = readregstart             'start storing registers at this address
            For k = 1 To RxNoOfRegs                                'reads from buffer, saves into registers
                HoldRegs(init_reg) = InBuf(start_byte)
                HoldRegs(init_reg) = (HoldRegs(init_reg) * 256) + InBuf(start_byte + 1)
                init_reg = init_reg + 1
                start_byte = start_byte + 2
            Next
        End If
        '------------------------------------------------------------
        'if function code = 4 then save value from input register
        '------------------------------------------------------------
        If the_function_code = 4 Then
            bytes_of_data = InBuf(2)                        'get # of data bytes in response
            counter = bytes_of_data \ 2                     'get # regs returned, 2 bytes/reg
            '------------------------------------------------------------------------
            'ensure number of bytes of data is consistent with original request
            '------------------------------------------------------------------------
            If Not (counter = RxNoOfRegs) Then
                Exit Sub
            End If
            start_byte = 3
            init_reg = readregstart                          'start storing at this address
            For k = 1 To RxNoOfRegs                                 'reads regs from buffer, saves into registers
                InputRegs(init_reg) = InBuf(start_byte)
                InputRegs(init_reg) = (InputRegs(init_reg) * 256) + InBuf(start_byte + 1)
                init_reg = init_reg + 1
                start_byte = start_byte + 2
            Next
        End If
    End Sub
End Module
