' Gives fixed names to the integer codes used across the program for token kinds, arithmetic and
' comparison operators, parser token classes, instructions and their sub-operations, so every
' place that produces or reads a code agrees on the number. The numbering restarts from 0 or 1 in
' many groups, so one value means different things in different groups: 1 is tBYTELITERAL, tadd,
' tLT, tDELIMITER and tAssign at once, and a value only makes sense next to the group it came
' from. Instruction families such as serial, GPS, window, file, database, socket, registry and LJ
' each have one code below 256 and a block of sub-operation codes from 500 upward. The Imports
' line brings the members of ZeusRunTime.KR.Constants into scope here without qualification.
Imports ZeusRunTime.KR.Constants

''' <summary>
''' Friend keeps these constants inside the declaring assembly, and being module members they can be
''' used there by bare name without a Constants prefix. In the main instruction list, most codes run
''' upward from 0 to 142. tSELECT is set to 1108 so it does not take 108, which tSELECTINT uses. The
''' values 143 and 144 are skipped before tCOM = 145.
''' </summary>
Friend Module Constants

    ' Program constants.
    Public Const tdelim As Integer = 0, tBYTELITERAL As Integer = 1, _
        tINTVARB As Integer = 2, tINPUTPORT As Integer = 3, _
        tFUNCTIONE As Integer = 4, tTEXT As Integer = 5, _
        tGLOBALx As Integer = 6, tFUNCRET As Integer = 7, _
        tdecmod As Integer = 8, tnoarg As Integer = 9, _
        teoe As Integer = 10, tWORDLITERAL As Integer = 11, _
        teot As Integer = 12, tdelim2 As Integer = 13, _
        tFORCEBYTE As Integer = 14, tREADREG As Integer = 15, _
        tREADREGBIT As Integer = 16, tIOPORT As Integer = 17, _
        tFLOATLITERAL As Integer = 18, tFLOATVARB As Integer = 19, _
        tCVTFUNCRET As Integer = 20, tARRAYVARB As Integer = 21, _
        tARRAYFVARB As Integer = 22, tSTRINGVARB As Integer = 23, _
        tTABLEADDRESS As Integer = 24, tSTRINGADDR As Integer = 25, _
        tVARBADDRESS As Integer = 26, tTABLEADDRESSNP As Integer = 27, _
        tFLOATMOD As Integer = 28, tFLOATFORMAT As Integer = 29, _
        tDECFORMAT As Integer = 30, tCONTROL As Integer = 31, _
        tFORCESTRING As Integer = 32, tStartParin As Integer = 33, _
        tEndParin As Integer = 34, tCRLF As Integer = 35, _
        tFORCEINTMODE As Integer = 36, tFORCEFLOATMODE As Integer = 37, _
        tFORCECHARMODE As Integer = 38, tFORCEVALMODE As Integer = 39, _
        tFORCEASCMODE As Integer = 40, tACOMMAND As Integer = 41, _
        tARRAYSVARB As Integer = 42, tFORCESTRINGMODE As Integer = 43, _
        tAWCOMMAND As Integer = 44, tARRAYMVARB As Integer = 45, _
        tARRAYMFVARB As Integer = 46, tARRAYMSVARB As Integer = 47

    ' Quick Boolean constants
    Public Const tlet As Integer = 0, tadd As Integer = 1, tsub As Integer = 2, tmult As Integer = 3, _
                        tdiv As Integer = 4, tand As Integer = 5, tor As Integer = 6, txor As Integer = 7, _
                        trem As Integer = 8, thmult As Integer = 9, tdiv2 As Integer = 10

    ' Boolean Constants.
    Public Const tEQU As Integer = 0, tLT As Integer = 1, tGT As Integer = 2, tNE As Integer = 3, tLTE As Integer = 4, tGTE As Integer = 5

    ' PC Constants
    Public Const tDELIMITER As Integer = 1, _
                           tVARIABLE As Integer = 2, _
                           tNUMBER As Integer = 3, _
                           tCOMMAND As Integer = 4, _
                           tFINISHED As Integer = 5, _
                           tLABEL As Integer = 6, _
                           tEOL As Integer = 7, _
                           tSTRING As Integer = 8, _
                           tQUOTE As Integer = 9, _
                           tSVAR As Integer = 10, _
                           tteoe As Integer = 11, _
                           ttoperand As Integer = 12, _
                           ttoperand2 As Integer = 13, _
                           ttinputport As Integer = 14, _
                           tFUNCTION As Integer = 15, _
                           tINP As Integer = 16, _
                           tFNUMBER As Integer = 17


    ' Instruction constants.
    Public Const tEND As Integer = 0, tAssign As Integer = 1, tGOTO As Integer = 2, tCONSOLECLS As Integer = 3, tPLAYSOUND As Integer = 4, _
                    tGOSUB As Integer = 5, tRETURN As Integer = 6, tSET As Integer = 7, tPAUSE As Integer = 8, _
                    tCONSOLE As Integer = 9, tRUNAPP As Integer = 10, tIF As Integer = 11, tIWFB As Integer = 12, _
                    tSLOOKUP As Integer = 13, tFIF As Integer = 14, _
                    tSLOOKDOWN As Integer = 15, tFOR As Integer = 16, tNEXT As Integer = 17, tFUNC As Integer = 18, tEXIT As Integer = 19, _
                    tENDFUNC As Integer = 20, tCALLFUNC As Integer = 21, tNOP As Integer = 22, tDEBUG As Integer = 23, tARGS As Integer = 24, _
                    tASSIGNFLOAT As Integer = 25, tBREAK As Integer = 26, tGETDATE As Integer = 27, tGETTIME As Integer = 28, _
                    tCURSOR As Integer = 29, tPRIORITY As Integer = 30, tONERROR As Integer = 31, tASSIGNSTRING As Integer = 32, _
                    tASSIGNMARRAY As Integer = 33, tASSIGNMFARRAY As Integer = 34, tASSIGNMSARRAY As Integer = 35, _
                    tGETARGS As Integer = 36, tGETARGSINT As Integer = 37, tGETARGSFLOAT As Integer = 38, tASSIGNARRAY As Integer = 39, _
                    tASSIGNFARRAY As Integer = 40, tSLEEP As Integer = 41, tFORMAT As Integer = 42, tGETARGSSTRING As Integer = 43, _
                    tCLEARLOCAL As Integer = 44, tBRANCH As Integer = 45, tLOOKUP As Integer = 46, tLOOKDOWN As Integer = 47, _
                    tARRAYGET As Integer = 48, tARRAYSET As Integer = 49, tPEEK As Integer = 50, tPOKE As Integer = 51, _
                    tONGOSUB As Integer = 52, tGETLABEL As Integer = 53, tGETTICS As Integer = 54, tCLEARGLOBAL As Integer = 55, _
                    tCLEARALL As Integer = 56, tRANDOM As Integer = 57, tMSGBOX As Integer = 58, tINPUTBOX As Integer = 59, _
                    tINSTR As Integer = 60, tMID As Integer = 61, tLEFT As Integer = 62, tRight As Integer = 63, tLEN As Integer = 64, _
                    tREPLACE As Integer = 65, tSIF As Integer = 66, tFFOR As Integer = 67, tFNEXT As Integer = 68, tASSIGNSARRAY As Integer = 69, _
                    tCALLINTFUNC As Integer = 70, tCALLFLOATFUNC As Integer = 71, tCALLSTRINGFUNC As Integer = 72, tABS As Integer = 73, _
                    tACOS As Integer = 74, tASIN As Integer = 75, tATAN As Integer = 76, tATAN2 As Integer = 77, tCEILING As Integer = 78, tCOS As Integer = 79, _
                    tCOSH As Integer = 80, tEXP As Integer = 81, tFLOOR As Integer = 82, tLOG As Integer = 83, tLOG10 As Integer = 84, tMAX As Integer = 85, _
                    tMIN As Integer = 86, tPOW As Integer = 87, tROUND As Integer = 88, tSIN As Integer = 89, tSINH As Integer = 90, tTAN As Integer = 91, tTANH As Integer = 92, _
                    tSQRT As Integer = 93, tPLATFORM As Integer = 94, tGETWORD As Integer = 95, tUPPER As Integer = 96, tLOWER As Integer = 97, _
                    tTRIM As Integer = 98, tTRIMEND As Integer = 99, tTRIMSTART As Integer = 100, tBEGINSWITH As Integer = 101, tENDSWITH As Integer = 102, _
                    tICAPS As Integer = 103, tPARSEVALUE As Integer = 104, tINSERT As Integer = 105, tOVERLAY As Integer = 106, tDOEVENTS As Integer = 107, _
                    tSELECT As Integer = 1108, tSELECTINT As Integer = 108, tSELECTFLOAT As Integer = 109, tSELECTSTRING As Integer = 110, _
                    tCASE As Integer = 111, tCASEELSE As Integer = 112, tENDSELECT As Integer = 113, tCALCRPN As Integer = 114, tGETOWNER As Integer = 115, _
                    tKEYSTATE As Integer = 116, tKEYDOWN As Integer = 117, tSETTIME As Integer = 118, tSETDATE As Integer = 119, tKEYREG As Integer = 120, _
                    tKEYUNREG As Integer = 121, tVERSION As Integer = 122, tBITSET As Integer = 123, tBITGET As Integer = 124, tINC As Integer = 125, _
                    tDEC As Integer = 126, tCLIPSET As Integer = 127, tCLIPGET As Integer = 128, tWILD As Integer = 129, tHEX As Integer = 130, _
                    tWRITEBIT As Integer = 131, tREADBIT As Integer = 132, tINSTRUCTIONS As Integer = 133, tFIX As Integer = 134, _
                    tTIMER As Integer = 135, tPLAYSOUNDR As Integer = 136, tCOLORBOX As Integer = 137, tAPPINFO As Integer = 138, _
                    tTOFLOAT As Integer = 139, tFROMFLOAT As Integer = 140, tAPPARGS As Integer = 141, tFUZZY As Integer = 142, _
                    tCOM As Integer = 145, tCOMOPEN As Integer = 500
    ''' <summary>
    ''' Holds three kinds of code in one declaration. tcomendargs through tcomsetstop (0–5) and
    ''' tcomsetrxbuffer through tcomsettimeout (1–4) are small argument codes that overlap each
    ''' other, so tcomsetport and tcomsetrxbuffer are both 1 and tcomsetbaud and tcomsettxbuffer are
    ''' both 2. tCOMCLOSE and the other tCOM… names continue the serial sub-operations from tCOMOPEN
    ''' = 500 to 522. tGPS = 151 is a family code whose sub-operations run 525–543, which leaves 523
    ''' and 524 unassigned between the two blocks.
    ''' </summary>
    Public Const tcomendargs As Integer = 0, tcomsetport As Integer = 1, tcomsetbaud As Integer = 2, tcomsetbits As Integer = 3, _
                    tcomsetparity As Integer = 4, tcomsetstop As Integer = 5, tCOMCLOSE As Integer = 501, tCOMBUFF As Integer = 502, tCOMINPUT As Integer = 503, tCOMERRORS As Integer = 504, tCOMCTS As Integer = 505, _
                    tCOMDSR As Integer = 506, tCOMSTATUS As Integer = 507, tCOMSETTINGS As Integer = 508, tcomsetrxbuffer As Integer = 1, _
                    tcomsettxbuffer As Integer = 2, tcomsetpriority As Integer = 3, tcomsettimeout As Integer = 4, tCOMDTR As Integer = 509, tCOMRTS As Integer = 510, tCOMOUTPUT As Integer = 511, tCOMPURGE As Integer = 512, _
                    tCOMWAITFORBYTE As Integer = 513, tCOMWAITFORWORD As Integer = 514, tCOMBGSUSPEND As Integer = 515, tCOMGETBYTE As Integer = 516, _
                    tCOMGETPACKET As Integer = 517, tCOMSENDWAITBYTE As Integer = 518, tCOMSENDWAITWORD As Integer = 519, tCOMBREAK As Integer = 520, _
                    tCOMGETVPACKET As Integer = 521, tCOMGETIDPACKET As Integer = 522, _
                    tGPS As Integer = 151, tGPSDONE As Integer = 525, tGPSLOAD As Integer = 526, tGPSUTIME As Integer = 527, tGPSUDATE As Integer = 528, _
                    tGPSLATITUDE As Integer = 529, tGPSLONGITUDE As Integer = 530, tGPSLONGITUDEHEM As Integer = 531, _
                    tGPSLATITUDEHEM As Integer = 532, tGPSTIME As Integer = 533, tGPSDATE As Integer = 534, tGPSSATELLITES As Integer = 535, tGPSALTITUDE As Integer = 536, _
                    tGPSCOURSE As Integer = 537, tGPSSPEED As Integer = 538, tGPSUNITLAT As Integer = 539, tGPSUNITLONG As Integer = 540, tGPSLATITUDEDEC As Integer = 541, tGPSLONGITUDEDEC As Integer = 542, tGPSCALCDIST As Integer = 543

    ''' <summary>
    ''' The window family code is 155. Its sub-operations start at 550, just after the GPS block
    ''' ends at 543, and they continue over this and the following lines with every value from 550
    ''' to 613 used once.
    ''' </summary>
    Public Const tWINDOW As Integer = 155, tWINDOWBUTTON As Integer = 550, tWINDOWTEXTBOXDATA As Integer = 551, tFORMCLS As Integer = 552, tFORMNEW As Integer = 553
    ''' <summary>
    ''' These tWINDOW…/tFORM… sub-operation values do not follow the same order as the twin… codes
    ''' declared further down. tWINDOWBUTTON is 550 while twinbutton is 4, and tFORMCLS is 552 while
    ''' twincls is 1. No fixed offset converts one set into the other, so any mapping between them
    ''' has to be made pair by pair.
    ''' </summary>
    Public Const tWINDOWLABEL As Integer = 554, tWINDOWTEXTBOX As Integer = 555, tFORMPRINT As Integer = 556, tFORMBGCOLOR As Integer = 557, tFORMTEXTCOLOR As Integer = 558
    Public Const tFORMFONT As Integer = 559, tFORMLINE As Integer = 560, tFORMRECTANGLE As Integer = 561, tFORMFILLRECTANGLE As Integer = 562, tFORMELLIPSE As Integer = 563, tFORMFILLELLIPSE As Integer = 564
    Public Const tFORMPEN As Integer = 565, tFORMBRUSH As Integer = 566, tFORMUPDATEAUTOON As Integer = 567, tFORMUPDATEAUTOOFF As Integer = 568, tFORMUPDATE As Integer = 569
    Public Const tFORMDRAWTEXT As Integer = 570, tFORMLOADBITMAP As Integer = 571, tFORMDRAWBITMAP As Integer = 572, tFORMBITMAPCOLOR As Integer = 573, tFORMBITMAPCOLORCLEAR As Integer = 574
    Public Const tFORMBITMAPSOURCE As Integer = 575, tFORMBITMAPTARGET As Integer = 576, tFORMMOUSEDOWN As Integer = 577, tFORMMOUSEX As Integer = 578, tFORMMOUSEY As Integer = 579
    ''' <summary>
    ''' tFORMMENU at 582 ends the FORM run that began at 550; the BITMAP codes continue straight on
    ''' from 583.
    ''' </summary>
    Public Const tFORMUPDATEBITMAP As Integer = 580, tFORMSETTINGS As Integer = 581, tFORMMENU As Integer = 582

    ''' <summary>
    ''' tFORMCREATEBITMAP takes 590 in the middle of this run of BITMAP codes, so it sits outside
    ''' the block of FORM values; the order of the names does not follow the order of the values.
    ''' </summary>
    Public Const tBITMAPDRAWBITMAP As Integer = 583, tBITMAPLINE As Integer = 584, tBITMAPRECTANGLE As Integer = 585, tBITMAPFILLRECTANGLE As Integer = 586
    Public Const tBITMAPELLIPSE As Integer = 587, tBITMAPFILLELLIPSE As Integer = 588, tBITMAPDRAWTEXT As Integer = 589, tFORMCREATEBITMAP As Integer = 590
    Public Const tBITMAPFILL As Integer = 591, tFORMCURMOUSEX As Integer = 592, tFORMCURMOUSEY As Integer = 593, tFORMMOUSEUP As Integer = 594
    Public Const tFORMMOUSEMOVE As Integer = 595, tWINDOWALLBUTTONS As Integer = 596, tFORMRES As Integer = 597, tFORMPOS As Integer = 598, tFORMBITMAPSAVE As Integer = 599
    ''' <summary>
    ''' The polygon codes 601–608 form one unbroken stretch that covers the create, add-point, draw
    ''' and fill steps for both the form and bitmap variants, plus the pen and brush settings.
    ''' </summary>
    Public Const tFORMTEXTBOXSELECTION As Integer = 600, tFORMCREATEPOLY As Integer = 601, tFORMADDPOINT As Integer = 602, tFORMDRAWPOLY As Integer = 603, tFORMDRAWFILLPOLY As Integer = 604
    Public Const tBITMAPDRAWPOLY As Integer = 605, tBITMAPDRAWFILLPOLY As Integer = 606, tPOLYPEN As Integer = 607, tPOLYBRUSH As Integer = 608
    ''' <summary>
    ''' tFORMLOADBITMAPR at 613 closes the window block. File sub-operations begin at 620, so
    ''' 614–619 are the only free values for new window sub-operations without renumbering.
    ''' </summary>
    Public Const tFORMSCREENWIDTH As Integer = 609, tFORMSCREENHEIGHT As Integer = 610, tFORMTEXTWIDTH As Integer = 611, tFORMTEXTHEIGHT As Integer = 612, tFORMLOADBITMAPR As Integer = 613

    ' Window Instruction constants.
    Public Const twinnew As Integer = 0, twincls As Integer = 1, twinlabel As Integer = 2, twintextbox As Integer = 3, twinbutton As Integer = 4, twinbuttonstate As Integer = 5, twintextboxdata As Integer = 6, _
    twinprint As Integer = 7, twinbgcolor As Integer = 8, twintextcolor As Integer = 9, twinfont As Integer = 10, twinline As Integer = 11, twinrectangle As Integer = 12, twinfillrectangle As Integer = 13, _
    twinellipse As Integer = 14, twinfillellipse As Integer = 15, twinpen As Integer = 16, twinbrush As Integer = 17, twinupdateauto As Integer = 18, twinupdate As Integer = 19, _
    twindrawtext As Integer = 20, twinloadbitmap As Integer = 21, twindrawbitmap As Integer = 22, twinbitmapcolor As Integer = 23, twinbitmapcolorclear As Integer = 24, _
    twinbitmapsource As Integer = 25, twinbitmaptarget As Integer = 26, twinmousedown As Integer = 27, twinmousex As Integer = 28, twinmousey As Integer = 29, twinupdatebitmap As Integer = 30, twinsettings As Integer = 31, _
    twinmenu As Integer = 32, twinmenustate As Integer = 33, twinbitmapdrawbitmap As Integer = 34, twinbitmapline As Integer = 35, twinbitmaprectangle As Integer = 36, twinbitmapfillrectangle As Integer = 37, _
    twinbitmapellipse As Integer = 38, twinbitmapfillellipse As Integer = 39, twinbitmapdrawtext As Integer = 40, twincreatebitmap As Integer = 41, twinbitmapfill As Integer = 42, _
    twincurmousex As Integer = 43, twincurmousey As Integer = 44, twinmouseup As Integer = 45, twinmousemove As Integer = 46, twinallbuttonstate As Integer = 47, twinres As Integer = 48, twinpos As Integer = 49, _
    twinbitmapsave As Integer = 50, twintextboxselect As Integer = 51, twincreatepoly As Integer = 52, twinaddpoint As Integer = 53, twindrawpoly As Integer = 54, twindrawfillpoly As Integer = 55, _
    twinbitmapdrawpoly As Integer = 56, twinbitmapdrawfillpoly As Integer = 57, twinpolypen As Integer = 58, twinpolybrush As Integer = 59, twinscreenwidth As Integer = 60, _
    twinscreenheight As Integer = 70, twintextwidth As Integer = 71, twintextheight As Integer = 72, twinloadbitmapr As Integer = 73, twinformname As Integer = 74

    ''' <summary>
    ''' These option codes start again at 0 and share values with the twin… codes above; twordwrapon
    ''' and twincls are both 1, and talignleft and twintextbox are both 3. A value therefore has to
    ''' be read where an option, not an instruction, is expected. twinendargs = 0 has the same value
    ''' as tcomendargs in the serial argument set.
    ''' </summary>
    Public Const twinendargs As Integer = 0, twordwrapon As Integer = 1, twordwrapoff As Integer = 2, _
    talignleft As Integer = 3, taligncenter As Integer = 4, talignright As Integer = 5, _
    tmultilineon As Integer = 6, tmultilineoff As Integer = 7, _
    tscrollnone As Integer = 8, tscrollhoriz As Integer = 9, tscrollvert As Integer = 10, tscrollboth As Integer = 11


    ' File instruction constants.
    Public Const tFILE As Integer = 159, tFILEI As Integer = 160, tFILEOPEN As Integer = 620
    ''' <summary>
    ''' File sub-operations continue from tFILEOPEN = 620 to 647 with no gaps. The family has two
    ''' codes, tFILE = 159 and tFILEI = 160. The database block starts at 650, so 648 and 649 are
    ''' unassigned.
    ''' </summary>
    Public Const tFILECLOSE As Integer = 621, tFILEWRITELINE As Integer = 622, tFILEREADLINE As Integer = 623, tFILEEOF As Integer = 624, _
                    tFILEPEEK As Integer = 625, tFILESEEK As Integer = 626, tFILEREAD As Integer = 627, tFILEWRITE As Integer = 628, _
                    tFILEQUICKLOAD As Integer = 629, tFILEQUICKSAVE As Integer = 630, tFILEQUICKADD As Integer = 631, tFILEDELETE As Integer = 632, _
                    tFILEMOVE As Integer = 633, tFILECOPY As Integer = 634, tFILEREADFILE As Integer = 635, tFILEWRITEFILE As Integer = 636, _
                    tFILEDIALOG As Integer = 637, tFILEINFO As Integer = 638, tFILEPOS As Integer = 639, tFILEQUICKSAVEALL As Integer = 640, _
                    tFILEQUICKLOADALL As Integer = 641, tFOLDERDELETE As Integer = 642, tFOLDERCREATE As Integer = 643, tFOLDERCHANGE As Integer = 644, _
                    tFOLDERCURRENT As Integer = 645, tFOLDERINFO As Integer = 646, tFILELOADRESOURCE As Integer = 647

    ' File open mode constants.
    Public Const tFileModeOpen As Integer = 0, tFileModeCreate As Integer = 1, tFileModeAppend As Integer = 2, tFileModeRead As Integer = 3, tFileModeWrite As Integer = 4, _
                 tFileModeBinaryOpen As Integer = 5, tFileModeBinaryCreate As Integer = 6, tFileModeBinaryAppend As Integer = 7


    ' Database instruction constants.
    Public Const tKRDB As Integer = 162, tKRDBOPEN As Integer = 650
    ''' <summary>
    ''' Database sub-operations continue from tKRDBOPEN = 650 through 659 under family code 162. The
    ''' field-type codes tKRDBint, tKRDBfloat and tKRDBstring (0–2) are a separate small set that
    ''' overlaps other low values such as tlet, tadd and tsub.
    ''' </summary>
    Public Const tKRDBCLOSE As Integer = 651, tKRDBADDFIELD As Integer = 652, tKRDBRECORDS As Integer = 653, tKRDBADDRECORD As Integer = 654, _
                    tKRDBREADRECORD As Integer = 655, tKRDBWRITERECORD As Integer = 656, tKRDBGETFIELD As Integer = 657, _
                    tKRDBSETFIELD As Integer = 658, tKRDBRESETFIELDS As Integer = 659

    ' Database constants.
    Public Const tKRDBint As Integer = 0, tKRDBfloat As Integer = 1, tKRDBstring As Integer = 2

    ' Socket instruction constants.
    Public Const tSOCK As Integer = 165, tSOCKCON As Integer = 660
    ''' <summary>
    ''' Socket sub-operations continue from tSOCKCON = 660 through 671 under family code 165. That
    ''' leaves 672–679 unused before the registry block at 680.
    ''' </summary>
    Public Const tSOCKLIS As Integer = 661, tSOCKCLOSE As Integer = 662, tSOCKDATA As Integer = 663, tSOCKOUTPUT As Integer = 664, tSOCKERROR As Integer = 665, _
                    tSOCKSTATE As Integer = 666, tSOCKBUFF As Integer = 667, tSOCKINPUT As Integer = 668, tSOCKCLEARE As Integer = 669, _
                    tSOCKQUICKCHECK As Integer = 670, tSOCKGETBYTE As Integer = 671

    ' Registry instruction constants.
    Public Const tREG As Integer = 170, tREGCREATEKEY As Integer = 680
    ''' <summary>
    ''' Registry sub-operations run from tREGCREATEKEY = 680 to tREGDELETEVALUE = 684 under family
    ''' code 170. The LJ block then starts at 700, leaving 685–699 unassigned.
    ''' </summary>
    Public Const tREGDELETEKEY As Integer = 681, tREGSETVALUE As Integer = 682, tREGGETVALUE As Integer = 683, _
                    tREGDELETEVALUE As Integer = 684

    ' LJ Instruction constants.
    Public Const tLJCOMMAND As Integer = 190
    ''' <summary>
    ''' The LJ family code is 190, and its sub-operations take 700–704 here and 705–708 on the next
    ''' line.
    ''' </summary>
    Public Const tLJVERSION As Integer = 700, tLJOPENU3 As Integer = 701, tLJCLOSE As Integer = 702, tLJEGET As Integer = 703, tLJEPUT As Integer = 704
    ''' <summary>
    ''' Each value from 700 to 708 is used exactly once across these two LJ lines, so the next free
    ''' LJ sub-operation value is 709.
    ''' </summary>
    Public Const tLJOPENU9 As Integer = 705, tLJADDREQUEST As Integer = 706, tLJGETRESULT As Integer = 707, tLJGOONE As Integer = 708

    ' Klimax Only
    Public Const tOPTION As Integer = 225
    ''' <summary>
    ''' tOPTION and tSTOP take 225 and 226. The next code in this group, tTABLE, starts at 233, so
    ''' 227–232 are not assigned anywhere in this module.
    ''' </summary>
    Public Const tSTOP As Integer = 226
    ''' <summary>
    ''' From tTABLE at 233, each constant is one more than the one before it, up to tENDIF at 252.
    ''' The "All Platforms" group then carries on at 253, so 233–257 is one unbroken run. A new code
    ''' cannot be put inside that run without taking a value that is already in use.
    ''' </summary>
    Public Const tTABLE As Integer = 233
    Public Const tENDIRQASM As Integer = 234
    Public Const tSTARTIRQASM As Integer = 235
    ''' <summary>
    ''' tFDIM = 236 is separate from tDIM = 253 further down. The two codes do not share a value.
    ''' </summary>
    Public Const tFDIM As Integer = 236
    ''' <summary>
    ''' tWHILE and tWEND take the neighbouring values 237 and 238, the same way tSTARTASM/tENDASM
    ''' use 242/241 and tSTARTIRQASM/tENDIRQASM use 235/234. In those last two pairs, the start code
    ''' is the higher number.
    ''' </summary>
    Public Const tWHILE As Integer = 237
    Public Const tWEND As Integer = 238
    Public Const tMACRO As Integer = 239
    Public Const tIRQFUNC As Integer = 240
    Public Const tENDASM As Integer = 241
    Public Const tSTARTASM As Integer = 242
    Public Const tENDLOAD As Integer = 243
    Public Const tLOADCOPROC As Integer = 244
    Public Const tINCLUDE As Integer = 245
    Public Const tSETDATA As Integer = 246
    Public Const tDATA As Integer = 247
    Public Const tPRINT As Integer = 248
    ''' <summary>
    ''' tGLOBAL = 249 has a different value from tGLOBALx = 6 in the first group. The two codes
    ''' belong to different groups and do not collide.
    ''' </summary>
    Public Const tGLOBAL As Integer = 249
    ''' <summary>
    ''' tGCONST = 250 and tCONST = 254 are distinct codes, just as tGSTRCONST = 257 and tSTRCONST =
    ''' 256 are.
    ''' </summary>
    Public Const tGCONST As Integer = 250
    Public Const tELSE As Integer = 251
    Public Const tENDIF As Integer = 252

    ' All Platforms
    Public Const tDIM As Integer = 253
    Public Const tCONST As Integer = 254
    ''' <summary>
    ''' tLIBS takes 255, and the two string-constant codes after it continue the sequence at 256 and
    ''' 257.
    ''' </summary>
    Public Const tLIBS As Integer = 255
    Public Const tSTRCONST As Integer = 256
    Public Const tGSTRCONST As Integer = 257

End Module
