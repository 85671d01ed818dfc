' Collects the numeric codes and native entry points that the program uses to drive multichannel
' audio boards through the native library pcxtl2np.dll. Most constants are one of two kinds: plain
' sequential codes compared for equality (board types, states, units, event kinds), or single-bit
' masks meant to be ORed into one word (formats, features, handle kinds, speaker positions).
' Several masks reuse the same bit value because each belongs to a different word. A status word
' splits into an error bit, a source, a class and a code through ERROR_MASK, SOURCE_MASK,
' CLASS_MASK and CODE_MASK. The Declare section at the end gives each exported function a VB
' signature, and the only field is hInstPCX.
Namespace SmoothStream5
Partial Module DigigramHiCommon

#Region " Informations generales sur la TOOLS "

#Region " Elements de configuration "

#Region " Connexion avec le driver materiel "

    'Constantes de connexion avec la couche driver
    Public Const MAX_STEREO_OUTAUDIO_BOARD As Short = 12
    ''' <summary>
    ''' The output and input stereo audio limits per board are both the literal 12. A table sized by
    ''' one of them fits the other direction only while the two literals stay equal, because neither
    ''' is written in terms of the other.
    ''' </summary>
    Public Const MAX_STEREO_INAUDIO_BOARD As Short = 12

    ''' <summary>
    ''' This is the length limit for an application name, the kind of string given to TOOLRegister
    ''' and TOOLKillPublicApplication as PmszAppName. It is a Short count of 15, which keeps the
    ''' name limit separate from the slot counts below.
    ''' </summary>
    Public Const SIZE_MAX_APP_NAME As Short = 15

    Public Const MAX_VPCXAPP_COUNT As Short = 10
    ''' <summary>
    ''' The value 128 is four times MAX_INSTANCE (32), but it is written as a literal rather than as
    ''' an expression. If MAX_INSTANCE changes, this constant keeps 128 unless it is edited by hand.
    ''' </summary>
    Public Const MAX_APP As Short = 128 '4*32
    ''' <summary>
    ''' MAX_INSTANCE and MAX_VPCXAPP_COUNT are independent Short limits, 32 and 10. Nothing ties
    ''' them together, so raising one leaves the other as it is.
    ''' </summary>
    Public Const MAX_INSTANCE As Short = 32

#Region " Virtualisation de DHS "

    ''' <summary>
    ''' These API selector codes are sequential values, not bit flags. PCX_API_VIRTUAL and VPCX_API
    ''' share 1, and PCX_OLD_API_ALL and PCX_API_ALL share 2, so a code read back maps to a name
    ''' only up to that sharing. TOTAL_API equals MIXART_API (5), the highest single-API code. A
    ''' range test 0..TOTAL_API therefore admits every single-API code and excludes the two combined
    ''' modes further down.
    ''' </summary>
    Public Const PCX_API As Integer = 0
    Public Const PCX_API_VIRTUAL As Integer = 1
    Public Const VPCX_API As Integer = 1
    Public Const PCX_OLD_API_ALL As Integer = 2 'Pour compatibilite anterieure
    Public Const PCX_API_ALL As Integer = 2
    Public Const NCX_API As Integer = 3
    Public Const RCX_API As Integer = 4
    Public Const MIXART_API As Integer = 5
    Public Const TOTAL_API As Integer = 5

    ''' <summary>
    ''' The combined modes are codes of their own, 6 and 7, and sit above TOTAL_API. They are not
    ''' formed by ORing the single codes: PCX_API Or PCX_API_VIRTUAL gives 1, not 6. They must
    ''' therefore be selected and recognised by equality.
    ''' </summary>
    Public Const PCX_NEW_API_ALL As Integer = 6 ' Like both PCX_API and PCX_API_VIRTUAL
    Public Const PCX_NEW_API_ALL_BUT_VPCX As Integer = 7 ' Like both PCX_API

#End Region

    ''' <summary>
    ''' The handle kinds are distinct bits, 1, 2, 4 and 8, so several kinds can be carried in one
    ''' word. PIPEHANDLE Or LISTHANDLE gives &amp;H9, and (kind And BOARDHANDLE) &lt;&gt; 0 tests
    ''' for a board handle whatever other bits are set.
    ''' </summary>
    Public Const PIPEHANDLE As Integer = &H1
    Public Const BOARDHANDLE As Integer = &H2
    Public Const ELEMENTHANDLE As Integer = &H4
    Public Const LISTHANDLE As Integer = &H8

    ''' <summary>
    ''' MISSING is 0, which is also the default value of an uninitialised Short. A presence variable
    ''' that is never assigned therefore reads as MISSING until something sets it to PRESENT.
    ''' </summary>
    Public Const MISSING As Short = 0
    Public Const PRESENT As Short = 1

#Region " Summary under Vista environment "

    'Flag valeur pour le VXDisplayInstallSummaryUnderVista
    Public Const VX_FLAG As Integer = &H1
    ''' <summary>
    ''' Each flag in this group is a single bit from &amp;H1 to &amp;H20, plus bit 31 below, so any
    ''' set of them ORs into one Integer. For example, VX_FLAG Or LX_FLAG gives &amp;H21, and (flags
    ''' And VX_HR_FLAG) &lt;&gt; 0 tests one member.
    ''' </summary>
    Public Const HOST_PREPROCESSING_FLAG As Integer = &H2

    Public Const VX_NP_FLAG As Integer = &H4
    Public Const VX_HR_FLAG As Integer = &H8
    Public Const VX_VX822V2_FLAG As Integer = &H10
    Public Const LX_FLAG As Integer = &H20

    ''' <summary>
    ''' &amp;H80000000 typed as Integer is -2147483648. Once this bit is set, the whole flag word is
    ''' negative, so a test such as flags &gt; 0 gives the wrong answer. Only (flags And
    ''' IGNORE_INSTALL_SETTINGS_FLAG) &lt;&gt; 0 isolates it. The Integer PmdwVXFlags parameter of
    ''' TOOLInitializeEx takes such a word without conversion.
    ''' </summary>
    Public Const IGNORE_INSTALL_SETTINGS_FLAG As Integer = &H80000000
#End Region

    'Port virtuel DHS01 Wave/IBL
    Public Const PCX_VIRTUAL_BOARD_NUM As Short = &HF
    ''' <summary>
    ''' PCX_VIRTUAL_BOARD_NUM is &amp;HF (15) and PCX_VIRTUAL_BOARD is 30, so the two are different
    ''' values and not interchangeable. The board-type list below also gives 30 to LCM220, so a
    ''' board-type field equal to 30 matches both names, and context decides which is meant.
    ''' </summary>
    Public Const PCX_VIRTUAL_BOARD As Short = 30

    ''' <summary>
    ''' These are two separate bits. When both kinds of system information are available the word is
    ''' 3, and each kind is tested with And rather than by equality.
    ''' </summary>
    Public Const PCX_SYSTEM_INFO_AVAILABLE As Integer = &H1
    Public Const VPCX_SYSTEM_INFO_AVAILABLE As Integer = &H2

#End Region

#Region " Taille "

    ''' <summary>
    ''' The units are sequential codes 0 to 3, and exactly one is chosen at a time. They are not
    ''' ORed together. Because MS_UNIT is 0, a unit variable left at its Short default selects
    ''' milliseconds.
    ''' </summary>
    Public Const MS_UNIT As Short = 0
    Public Const SAMPLE_UNIT As Short = 1
    Public Const BYTES_UNIT As Short = 2
    Public Const FRAME_UNIT As Short = 3

#End Region

#End Region

#Region " Fonctionnalites hardware et logicielles connues par la TOOLS "
#Region " Definition des cartes "

    'Differentes versions de cartes possibles avec leur code carte associe

    Public Const PCX_NO_PRESENT As Short = 0

    ''' <summary>
    ''' Board-type codes are compared for equality, and none of them is a bit mask. Families occupy
    ''' numeric bands: single codes below 60, HR 60..79, VPCX 129..149, VX 150..179, NCX 200..229,
    ''' RCX 230..239, then 250 and 251. A family test is therefore an inclusive range check on the
    ''' matching FIRST and LAST pair. PCX_NO_PRESENT (0) lies below every band.
    ''' </summary>
    Public Const PCX9 As Short = 1

    Public Const PCX11 As Short = 2
    Public Const PCX20 As Short = 3
    Public Const PCX80 As Short = 4

    ''' <summary>
    ''' PCX11PLUS and PCX20_V2 take 5 and 6, next to PCX80 (4), and PCXC jumps to 10. Codes 7 to 9
    ''' carry no name here, so a lookup table indexed by board code needs entries or a default for
    ''' them.
    ''' </summary>
    Public Const PCX11PLUS As Short = 5 'PCX11PLUS est separe de PCX20
    Public Const PCX20_V2 As Short = 6 'PCX20_V2 est separe de PCX20
    Public Const PCXC As Short = 10

    ''' <summary>
    ''' The pocket card variants run 15, 16 and 17, and PCXPOCKET_V3 and its successors appear far
    ''' away at 180..182. A test for "any PCXPOCKET" therefore cannot be one contiguous range.
    ''' </summary>
    Public Const PCXPOCKET As Short = 15
    Public Const PCXPOCKET_AD As Short = 16
    Public Const PCXPOCKET_V2 As Short = 17

    'RCX
    Public Const PCX801 As Short = 20
    ''' <summary>
    ''' The PCX8xx and PCX44x codes from 20 to 28 are consecutive. Code 29 has no name, and 30
    ''' begins the LCM/LAM run.
    ''' </summary>
    Public Const PCX821 As Short = 21
    Public Const PCX800 As Short = 22
    Public Const PCX820 As Short = 23
    Public Const PCX440 As Short = 24
    Public Const PCX221 As Short = 25
    Public Const PCX822 As Short = 26
    Public Const PCX442 As Short = 27
    Public Const PCX441 As Short = 28

    'LCM/LAM
    Public Const LCM220 As Short = 30
    ''' <summary>
    ''' The LCM/LAM run is 30..36, and its first value, LCM220 (30), equals PCX_VIRTUAL_BOARD. A
    ''' board type of 30 must be interpreted from where it came from, not from the number alone.
    ''' </summary>
    Public Const LCM440 As Short = 31
    Public Const LAM420 As Short = 32
    Public Const LCM440_V2 As Short = 33
    Public Const LCM220_V2 As Short = 34
    Public Const LCM200_V2 As Short = 35
    Public Const LCM420_V2 As Short = 36

    'Nouveautes PCX924 et PCX11+ 24Bits
    Public Const PCX11PLUS24 As Short = 40
    ''' <summary>
    ''' PCX11PLUS24 through AEQ24 occupy 40 to 43. PCX924_MIC follows at 51, leaving 44..50 unnamed.
    ''' </summary>
    Public Const PCX924 As Short = 41
    Public Const PCX22 As Short = 42
    Public Const AEQ24 As Short = 43

    Public Const PCX924_MIC As Short = 51 'PCX924_MIC est une version de PCX924 avec microphone
    ' jumpere up

    Public Const HR_FIRST As Short = 60

    ''' <summary>
    ''' The HR band starts at HR_FIRST (60), and within 60..67 each VX model is even and its PCX
    ''' twin is the next odd code. Clearing bit 0 therefore maps a PCX code to its VX twin. For
    ''' example, PCX1222_HR (65) And Not 1 gives 64, which is VX1222_HR.
    ''' </summary>
    Public Const VX882_HR As Short = 60 'VX/PCX882 sont fonctionnellement similaires
    Public Const PCX882_HR As Short = 61

    Public Const VX881_HR As Short = 62 'VX/PCX881 sont fonctionnellement similaires
    Public Const PCX881_HR As Short = 63

    Public Const VX1222_HR As Short = 64 'VX/PCX1222 sont fonctionnellement similaires
    Public Const PCX1222_HR As Short = 65

    Public Const VX1221_HR As Short = 66 'VX/PCX1221 sont fonctionnellement similaires
    Public Const PCX1221_HR As Short = 67

    ''' <summary>
    ''' Codes 70 to 74 follow the paired run, and 68, 69 and 75..79 are unnamed. They still fall
    ''' inside 60..HR_LAST, so a range test counts them as HR even though no name is defined for
    ''' them.
    ''' </summary>
    Public Const VX222HR As Short = 70
    Public Const PCX924HR As Short = 71
    Public Const VX222HR_MIC As Short = 72
    Public Const PCX22HR As Short = 73
    Public Const PCX924HR_MIC As Short = 74

    ''' <summary>
    ''' The HR test is inclusive at both ends. For PCX22HR (73), 60 &lt;= 73 &lt;= 79 holds. VX222
    ''' (150) falls outside the band and belongs to the VX band instead.
    ''' </summary>
    Public Const HR_LAST As Short = 79

    'PCX
    Public Const PCXVXNP As Short = 0        'Elements de type VXPOCKET serie 200
    ''' <summary>
    ''' These three values, 0 to 2, form a separate sub-type space. Their numbers coincide with
    ''' PCX_NO_PRESENT (0), PCX9 (1) and PCX11 (2), so they must never be stored in the same field
    ''' as a board-type code.
    ''' </summary>
    Public Const PCXVX_V2 As Short = 1       'Elements de type VXPOCKET serie 400
    Public Const EBT_IS_VX As Short = 2      'New type of paket (>2 : VXPOCKET serie 400)

    'VPCX
    Public Const BK_PC_CARD_FRONT_END As Short = &H7F
    ''' <summary>
    ''' BK_PC_CARD_FRONT_END is &amp;H7F (127) and SBA220 is 128. Both sit just below VPCX_FIRST
    ''' (129), so neither passes a VPCX range test.
    ''' </summary>
    Public Const SBA220 As Short = 128

    ''' <summary>
    ''' VPCX_FIRST, VPCX_WAVE_BOARD and VPCX all equal 129. A switch over board types cannot list
    ''' two of these names as separate Case values without the duplicate matching the same code.
    ''' </summary>
    Public Const VPCX_FIRST As Short = 129
    Public Const VPCX_WAVE_BOARD As Short = 129
    Public Const VPCX_PC_BOARD As Short = 130
    Public Const VPCX_DSOUND_BOARD As Short = 131
    Public Const VPCX As Short = VPCX_FIRST

    ''' <summary>
    ''' VPCX_LAST closes the band 129..149, which is 21 codes, of which the names above cover 129,
    ''' 130 and 131.
    ''' </summary>
    Public Const VPCX_LAST As Short = 149

    'VXPOCKET
    Public Const VX_FIRST As Short = 150

    ''' <summary>
    ''' VX222 equals VX_FIRST (150), and VX222_MIC is 152, skipping 151. VX820 and VX822 follow at
    ''' 155 and 156.
    ''' </summary>
    Public Const VX222 As Short = 150      'Elements de type VXPOCKET serie 200
    Public Const VX222_MIC As Short = 152  'Carte avec un micro High Z en plus 

    Public Const VX820 As Short = 155       'Elements de type VXPOCKET serie 400
    Public Const VX822 As Short = 156

    ''' <summary>
    ''' VXPOCKET (170) and VXPOCKET_440 (176) lie inside 150..VX_LAST, so the VX range test admits
    ''' them along with the VX22x and VX82x codes.
    ''' </summary>
    Public Const VXPOCKET As Short = 170           'DHS < 751
    Public Const VXPOCKET_440 As Short = 176       'Nouveau type de paket (avec un 4*4 inside)

    Public Const VX_LAST As Short = 179

    ''' <summary>
    ''' The PCXPOCKET_V3 family, 180 to 182, sits just past VX_LAST (179). A VX range test rejects
    ''' these codes even though the comments tie two of them to VX models.
    ''' </summary>
    Public Const PCXPOCKET_V3 As Short = 180
    Public Const PCXPOCKET_240 As Short = 181  'Virtualise le Vxpocket 222
    Public Const PCXPOCKET_440 As Short = 182  'Virtualise le Vxpocket 422

    'NCX
    Public Const NCX_FIRST As Short = 200
    'Carte version NCX220 avec DSP 56002
    Public Const NCX220_56002 As Short = 200
    'Carte version NCX400 avec DSP 56002
    Public Const NCX400_56002 As Short = 201
    'Carte version NCX040 avec DSP 56002
    Public Const NCX040_56002 As Short = 202
    'Carte version NCX200 avec DSP 56002
    Public Const NCX200_56002 As Short = 203
    'Carte version NCX020 avec DSP 56002
    Public Const NCX020_56002 As Short = 204
    'Carte version NCX220 avec DSP 56303
    Public Const NCX220_56303 As Short = 205
    'Carte version NCX400 avec DSP 56303
    Public Const NCX400_56303 As Short = 206
    'Carte version NCX040 avec DSP 56303
    Public Const NCX040_56303 As Short = 207
    'Carte version NCX200 avec DSP 56303
    Public Const NCX200_56303 As Short = 208
    'Carte version NCX020 avec DSP 56303
    Public Const NCX020_56303 As Short = 209
    'Fin NCX
    Public Const NCX_LAST As Short = 229

    'RCX
    Public Const RCX_FIRST As Short = 230
    'Carte version RCX220 avec DSP 56303
    Public Const RCX220 As Short = 230
    'Fin RCX
    Public Const RCX_LAST As Short = 239

    'MixArt 
    Public Const MIXART_FIRST As Short = &HFA       '250
    ''' <summary>
    ''' MIXART_FIRST is &amp;HFA, which is 250. MIXART, MIXART_8 and MIXART_LAST all alias it, so
    ''' the range test FIRST..LAST matches the single code 250. The NCX band 200..229 and the RCX
    ''' band 230..239 above both end below it, and BOARD_PCX3 further down also holds 250.
    ''' </summary>
    Public Const MIXART As Short = MIXART_FIRST        '250
    Public Const MIXART_8 As Short = MIXART_FIRST      '250
    Public Const MIXART_LAST As Short = MIXART_FIRST   '250

    ''' <summary>
    ''' The MIXART8 variants 0 to 3 are sub-type values, not board types. They overlap the board
    ''' codes 0 to 3 numerically, so they live in a field of their own.
    ''' </summary>
    Public Const MIXART8 As Short = 0
    Public Const MIXART8_AES As Short = 1
    Public Const MIXART8_COBRANET As Short = 2
    Public Const MIXART8_ETHERSOUND As Short = 3

    ' LXES 
    Public Const LXES_FIRST As Short = &HFB       '251
    ''' <summary>
    ''' The LXES family is the single code &amp;HFB (251), one above MixArt. LX6464ES below is again
    ''' a sub-type value of 0, outside the board-type numbering.
    ''' </summary>
    Public Const LXES As Short = LXES_FIRST        '251
    Public Const LXES_LAST As Short = LXES_FIRST   '251

    Public Const LX6464ES As Short = 0

#End Region

#Region "   Type de bus entre la carte et l'ordinateur "

    ''' <summary>
    ''' The bus kinds are sequential codes 1 to 5, and UNKNOWNBUS jumps to 99. Zero has no name, so
    ''' a bus field still holding its Short default of 0 matches none of these codes.
    ''' </summary>
    Public Const ISABUS As Short = 1
    Public Const PCIBUS As Short = 2
    Public Const PCCARDBUS As Short = 3
    Public Const ETHERNETBUS As Short = 4
    Public Const USBBUS As Short = 5
    Public Const UNKNOWNBUS As Short = 99

#End Region
#End Region

#Region " Nouveau parsing des resources "
    'Tableau de codes lus par DCxDispatcherReceiveProc()
    Public Const BOARD_ADDRESS_MASK As Integer = (-2)                   '0xfffffffe   ; /* Masque */
    ''' <summary>
    ''' A resource word carries the address in every bit except bit 0, and the space kind in bit 0.
    ''' BOARD_ADDRESS_MASK is -2, whose bit pattern is &amp;HFFFFFFFE. For &amp;HD001, word And
    ''' BOARD_ADDRESS_MASK gives &amp;HD000, and word And BOARD_ADDRESS_SPACE_MASK gives 1, which is
    ''' BOARD_ADDRESS_IO_SPACE. For &amp;HD000 the space result is 0, which is
    ''' BOARD_ADDRESS_MEM_SPACE.
    ''' </summary>
    Public Const BOARD_ADDRESS_SPACE_MASK As Integer = 1                '0x00000001   ; /* Masque */
    Public Const BOARD_ADDRESS_MEM_SPACE As Integer = 0                 '0x00000000   ; /* Espace memoire */
    Public Const BOARD_ADDRESS_IO_SPACE As Integer = 1                  '0x00000001   ; /* Espace IO */
#End Region

#Region " Direction et type de mode de pipe "
    ''' <summary>
    ''' Direction uses bit 0 (PIPE_IN is 1) and the offline flag uses bit 1 (PIPE_OFFLINE is 2), so
    ''' the two combine. An offline input is PIPE_IN Or PIPE_OFFLINE, which is 3, and an online
    ''' output is 0. Testing (mode And PIPE_IN) reads the direction whatever the offline bit is.
    ''' </summary>
    Public Const PIPE_IN As Integer = 1
    Public Const PIPE_OUT As Integer = 0

    Public Const PIPE_OFFLINE As Integer = 2
    Public Const PIPE_ONLINE As Integer = 0

    'Audio Virtualisation
    Public Const AUDIO_VIRTUAL_DEVICE As Integer = 4
    ''' <summary>
    ''' The three named bits are 1, 2 and 4, and the zero-valued names stand for the absence of a
    ''' bit. A physical input is AUDIO_PHYSICAL Or AUDIO_IN, which is 3. A virtual output is 0,
    ''' equal to both AUDIO_VIRTUAL and AUDIO_OUT.
    ''' </summary>
    Public Const AUDIO_PHYSICAL As Integer = 1
    Public Const AUDIO_VIRTUAL As Integer = 0
    Public Const AUDIO_IN As Integer = 2
    Public Const AUDIO_OUT As Integer = 0
#End Region

#Region " Application et type de demande de pipe "
    '---------------------------------------------------------
    'Definitions standard pour le type d'application
    '---------------------------------------------------------
    Public Const APP_PRIVATE As Integer = 1
    ''' <summary>
    ''' APP_PUBLIC is 0 and APP_PRIVATE is 1, declared as Integer. TOOLRegister's PmwPublicPrivate
    ''' is a Short, and both values convert to Short exactly, so either can be passed there.
    ''' </summary>
    Public Const APP_PUBLIC As Integer = 0
#End Region

#Region " Types de donnees supportees "

#Region " Format des donnees "

    'Format d'entree/sortie flux des pipes
    '"PR" doit etre interprete "Supporte en PR RuntimeControl Parameter"

#Region " Format de donnees en playrec "
    '/* Les formats entrants */
    Public Const STREAM_FMT_MPEGI As Integer = &H20            'PR supported
    ''' <summary>
    ''' Each format is one bit from &amp;H20 to &amp;H10000, so a set of formats is their Or:
    ''' STREAM_FMT_LIN_16 Or STREAM_FMT_MPEGII gives &amp;H140. The DSP_CAN_PR_ masks further down
    ''' use the same bit for every format. A wanted format can therefore be tested straight against
    ''' a DSP feature word, for example (features And STREAM_FMT_AAC) &lt;&gt; 0.
    ''' </summary>
    Public Const STREAM_FMT_MPEGII As Integer = &H40           'PR supported
    Public Const STREAM_FMT_MPEGIII As Integer = &H800         'PR supported
    Public Const STREAM_FMT_LIN_8 As Integer = &H80            'PR supported
    Public Const STREAM_FMT_LIN_16 As Integer = &H100          'PR supported
    Public Const STREAM_FMT_LIN_24 As Integer = &H200
    Public Const STREAM_FMT_CELP As Integer = &H400
    Public Const STREAM_FMT_GSM As Integer = &H1000            'PR supported for RCX
    Public Const STREAM_FMT_AAC As Integer = &H2000            'PR supported
    Public Const STREAM_FMT_WMA As Integer = &H4000            'PR supported
    ''' <summary>
    ''' STREAM_FMT_LIN_32 is &amp;H8000, which is 32768 as an Integer, and
    ''' STREAM_FMT_LIN_MULTICHANNEL needs bit 16. The Short PmwSupportedFormats parameter of the
    ''' TOOLAllocatePipe family holds at most 32767 as a positive value. Bit 15 fits there only as
    ''' the pattern -32768, and bit 16 does not fit a Short at all.
    ''' </summary>
    Public Const STREAM_FMT_LIN_32 As Integer = &H8000         'PR supported
    Public Const STREAM_FMT_LIN_MULTICHANNEL As Integer = &H10000    'PR supported for MixArt card only
#End Region

#Region " Format de donnees en hostcoder/hostdecoder "
    ''' <summary>
    ''' The host formats use 1 and 2, the same bits as HOST_CAN_PR_MPEGIII_MASK and
    ''' HOST_CAN_PR_AAC_MASK. A host feature word can therefore be tested with these values
    ''' directly.
    ''' </summary>
    Public Const HOST_MPEGIII As Integer = 1
    Public Const HOST_AAC As Integer = &H2
#End Region

#Region " Flag passe en parametre pour un MPEGIII (X.y) "

    ''' <summary>
    ''' &amp;H80000000 as an Integer is -2147483648, so a parameter carrying this flag turns
    ''' negative. The flag is read with (value And LAST_BUFFER_TO_HOST) &lt;&gt; 0, and any other
    ''' bits in the word stay readable through a mask that excludes bit 31.
    ''' </summary>
    Public Const LAST_BUFFER_TO_HOST As Integer = &H80000000

#End Region

#Region " Niveaux, audios et UER "

    Public Const MUTE_ON As Short = 1
    Public Const MUTE_OFF As Short = 0

    ''' <summary>
    ''' The digital ceiling is 18 and the analog ceiling is 0, equal to LEVEL_0DB, and
    ''' LEVEL_NEGATIVE_INFINITY is -110. A digital level therefore runs from -110 up to 18, and an
    ''' analog level from -110 up to 0. All of these fit a Short.
    ''' </summary>
    Public Const MAX_DIGITAL_LEVEL As Short = 18
    Public Const MAX_ANALOG_LEVEL As Short = 0
    Public Const LEVEL_0DB As Short = 0
    Public Const LEVEL_NEGATIVE_INFINITY As Short = -110

    ''' <summary>
    ''' A pipe or stream handle of 0 means none. A handle variable left at its Integer default
    ''' therefore reads as NO_PIPE or NO_STREAM until an allocation call fills it.
    ''' </summary>
    Public Const NO_PIPE As Integer = 0
    Public Const NO_STREAM As Integer = 0

    ''' <summary>
    ''' The AUDIO_ masks describe several different words, so bit values repeat. &amp;H1 names
    ''' analog presence, SRC-out behaviour, mixed micro and line-in level. &amp;H2 names digital,
    ''' digital sync, EtherSound and micro-in level. Which meaning applies depends on which word was
    ''' read, not on the bit.
    ''' </summary>
    Public Const AUDIO_ANALOG_PRESENT_MASK As Integer = &H1
    Public Const AUDIO_LEVEL_PRESENT_MASK As Integer = &H10
    Public Const AUDIO_COBRANET_PRESENT_MASK As Integer = &H40
    Public Const AUDIO_DIGITAL_PRESENT_MASK As Integer = &H2
    Public Const AUDIO_DIGITAL_SYNCHRO_PRESENT_MASK As Integer = &H2
    Public Const AUDIO_DIGITAL_DATA_PRESENT_MASK As Integer = &H4
    Public Const AUDIO_ANALOG_MICRO_PRESENT_MASK As Integer = &H8
    Public Const AUDIO_CD_ANALOG_INPUT_PRESENT_MASK As Integer = &H20
    Public Const AUDIO_MORE_FEATURES_MASK As Integer = &H80
    ''' <summary>
    ''' AUDIO_ETHERSOUND_PRESENT_MASK reuses &amp;H2 and the SRC masks reuse &amp;H10 and &amp;H20.
    ''' This is the same bit layout as AUDIO_DIGITAL_PRESENT_MASK, AUDIO_LEVEL_PRESENT_MASK and
    ''' AUDIO_CD_ANALOG_INPUT_PRESENT_MASK, but in another word.
    ''' </summary>
    Public Const AUDIO_ETHERSOUND_PRESENT_MASK As Integer = &H2
    Public Const AUDIO_SRC_PRESENT_MASK As Integer = &H10
    Public Const AUDIO_SRC_IO_SHARED_MASK As Integer = &H20
    Public Const AUDIO_SRC_OUT_DISABLES_DIGITAL_INPUT_MASK As Integer = &H1
    Public Const AUDIO_MIXED_MICRO_PRESENT_MASK As Integer = &H1
    Public Const AUDIO_ON_SYNC_CONNECTOR_PRESENT_MASK As Integer = &H8
    ''' <summary>
    ''' The level and microphone parameter masks restart at &amp;H1 and run to &amp;H10. The TOOL_
    ''' variants further down place these same five flags eight bits higher (&amp;H100 to
    ''' &amp;H1000), so those can share one 32-bit word with the presence bits.
    ''' </summary>
    Public Const AUDIO_LINE_IN_LEVEL_PRESENT_MASK As Integer = &H1
    Public Const AUDIO_MICRO_IN_LEVEL_PRESENT_MASK As Integer = &H2
    Public Const AUDIO_CD_IN_LEVEL_PRESENT_MASK As Integer = &H4
    Public Const AUDIO_MIC_IN_48V_PRESENT_MASK As Integer = &H8
    Public Const AUDIO_MIC_IN_COMPRESSOR_PRESENT_MASK As Integer = &H10

    ''' <summary>
    ''' The AFI masks, &amp;H8, &amp;H10 and &amp;H20, are single bits that can be ORed together.
    ''' Both meters together give &amp;H30.
    ''' </summary>
    Public Const AFI_GAIN_DIGITAL_PIPE As Integer = &H8
    Public Const AFI_VU_METERS As Integer = &H10
    Public Const AFI_PEAK_METERS As Integer = &H20

    ''' <summary>
    ''' The DATA_FROM bits equal the matching presence masks: analog &amp;H1, digital sync &amp;H2,
    ''' digital data &amp;H4, micro &amp;H8, CD &amp;H20 and CobraNet &amp;H40. A requested source
    ''' can therefore be checked against an input's equipment mask with one And. DATA_FROM_NO_INPUT
    ''' is 0 and declared Short, while the rest are Integer.
    ''' </summary>
    Public Const DATA_FROM_NO_INPUT As Short = 0
    Public Const DATA_FROM_ANALOG As Integer = &H1
    Public Const DATA_FROM_DIGITAL_SYNCHRO As Integer = &H2
    Public Const DATA_FROM_DIGITAL_DATA As Integer = &H4
    Public Const DATA_FROM_MICRO As Integer = &H8
    Public Const DATA_FROM_CD As Integer = &H20
    Public Const DATA_FROM_COBRANET As Integer = &H40
    ''' <summary>
    ''' DATA_FROM_SYNC_CONNECTOR is &amp;H41, the CobraNet bit plus the analog bit, so &amp;H41 And
    ''' DATA_FROM_COBRANET gives &amp;H40. A test with And for CobraNet also fires for the sync
    ''' connector, while an equality test keeps the two apart.
    ''' </summary>
    Public Const DATA_FROM_SYNC_CONNECTOR As Integer = &H41

    ''' <summary>
    ''' The input properties are single bits 1, 2 and 4, with 0 meaning none. Phantom power and
    ''' synchronous UER together give &amp;H3.
    ''' </summary>
    Public Const IN_NO_PROPERTIES As Short = 0
    Public Const IN_PROPERTIES_MIC_48V As Integer = &H1
    Public Const IN_PROPERTIES_UER_SYNC As Integer = &H2
    Public Const IN_PROPERTIES_UER_ASYNC As Integer = &H4

    ''' <summary>
    ''' A UER status byte keeps its mode in the low two bits, where UER_MODE_MASK is 3. UER_NO_MODE
    ''' and UER_MODE_UNKNOWN are both 0, so an unset mode and an unknown mode read the same.
    ''' </summary>
    Public Const UER_NO_MODE As Short = 0
    Public Const UER_MODE_UNKNOWN As Short = 0
    Public Const UER_PROFESSIONAL As Short = 1
    Public Const UER_CONSUMER As Short = 2
    Public Const UER_MODE_MASK As Short = 3

    Public Const UER_SRC_OUT_MASK As Integer = &H10
    Public Const UER_IS_AUDIO_MODE As Integer = &H0
    Public Const UER_IS_DATA_MODE As Integer = &H20
    Public Const UER_AUDIO_DATA_MASK As Integer = &H20
    Public Const UER_IS_NO_COPYRIGHT As Integer = &H0
    Public Const UER_IS_COPYRIGHT As Integer = &H40
    Public Const UER_COPYRIGHT_MASK As Integer = &H40
    Public Const UER_IS_CHANNEL_UNDEFINED As Integer = &H0
    Public Const UER_IS_CHANNEL_STEREO As Integer = &H80
    Public Const UER_CHANNEL_MODE_MASK As Integer = &H80

    ''' <summary>
    ''' The UER data presence states are sequential codes 0 to 2, with unknown first, so a Short
    ''' left at its default reads as UER_DATA_UNKNOWN.
    ''' </summary>
    Public Const UER_DATA_UNKNOWN As Short = 0
    Public Const UER_NO_DATA As Short = 1
    Public Const UER_DATA_PRESENT As Short = 2

    ''' <summary>
    ''' The video standards are sequential codes 0 to 4, not flags, and only one applies at a time.
    ''' </summary>
    Public Const VIDEO_NTSC_Sqr As Integer = 0
    Public Const VIDEO_PAL_Sqr As Integer = 1
    Public Const VIDEO_NTSC_601 As Integer = 2
    Public Const VIDEO_PAL_601 As Integer = 3
    Public Const VIDEO_NTSC_4Fsc As Integer = 4

#End Region

#Region " Format multicanaux "

    'NOTES : Ces valeurs sont celles definies deja
    '        par le SDK de Microsoft dans ksmedia.h
    '        Ainsi il sera possible de mettre un
    'pointeur vers la structure KSAUDIO_CHANNEL_CONFIG
    'a la place de cette valeur standard
    Public Const SPEAKER_FRONT_LEFT As Integer = &H1
    ''' <summary>
    ''' Each speaker position is one bit, and a layout is the Or of its positions. FRONT_LEFT Or
    ''' FRONT_RIGHT gives &amp;H3. Adding FRONT_CENTER, LOW_FREQUENCY, SIDE_LEFT and SIDE_RIGHT
    ''' gives &amp;H60F, the set listed in the first commented-out define below.
    ''' </summary>
    Public Const SPEAKER_FRONT_RIGHT As Integer = &H2
    Public Const SPEAKER_FRONT_CENTER As Integer = &H4
    Public Const SPEAKER_LOW_FREQUENCY As Integer = &H8
    Public Const SPEAKER_BACK_LEFT As Integer = &H10
    Public Const SPEAKER_BACK_RIGHT As Integer = &H20
    Public Const SPEAKER_FRONT_LEFT_OF_CENTER As Integer = &H40
    Public Const SPEAKER_FRONT_RIGHT_OF_CENTER As Integer = &H80
    Public Const SPEAKER_BACK_CENTER As Integer = &H100

    ''' <summary>
    ''' The side and top positions continue from bit 9 (&amp;H200) to bit 17 (&amp;H20000). Adding
    ''' BACK_LEFT and BACK_RIGHT (&amp;H30) to the &amp;H60F set gives &amp;H63F, the set listed in
    ''' the second commented-out define below.
    ''' </summary>
    Public Const SPEAKER_SIDE_LEFT As Integer = &H200
    Public Const SPEAKER_SIDE_RIGHT As Integer = &H400
    Public Const SPEAKER_TOP_CENTER As Integer = &H800
    Public Const SPEAKER_TOP_FRONT_LEFT As Integer = &H1000
    Public Const SPEAKER_TOP_FRONT_CENTER As Integer = &H2000
    Public Const SPEAKER_TOP_FRONT_RIGHT As Integer = &H4000
    Public Const SPEAKER_TOP_BACK_LEFT As Integer = &H8000
    Public Const SPEAKER_TOP_BACK_CENTER As Integer = &H10000
    Public Const SPEAKER_TOP_BACK_RIGHT As Integer = &H20000

    ''' <summary>
    ''' The stereo pair sits at bits 29 and 30, far above the positional bits, so together they add
    ''' &amp;H60000000. The two "plus 2" sets in the comments below work out to &amp;H6000060F and
    ''' &amp;H6000063F.
    ''' </summary>
    Public Const SPEAKER_STEREO_LEFT As Integer = &H20000000
    Public Const SPEAKER_STEREO_RIGHT As Integer = &H40000000

#Region " Etiquettes particulieres "
    '#define DIGIGRAM_5POINT1                (SPEAKER_FRONT_LEFT | SPEAKER_FRONT_RIGHT | SPEAKER_FRONT_CENTER | SPEAKER_LOW_FREQUENCY | SPEAKER_SIDE_LEFT | SPEAKER_SIDE_RIGHT)
    Public Const DIGIGRAM_5POINT1 As Boolean = True

    '#define DIGIGRAM_7POINT1                (SPEAKER_FRONT_LEFT | SPEAKER_FRONT_RIGHT | SPEAKER_FRONT_CENTER | SPEAKER_LOW_FREQUENCY | SPEAKER_BACK_LEFT    | SPEAKER_BACK_RIGHT    | SPEAKER_SIDE_LEFT | SPEAKER_SIDE_RIGHT)
    Public Const DIGIGRAM_7POINT1 As Boolean = True


    '#define DIGIGRAM_5POINT1_PLUS2          (SPEAKER_FRONT_LEFT | SPEAKER_FRONT_RIGHT | SPEAKER_FRONT_CENTER | SPEAKER_LOW_FREQUENCY | SPEAKER_SIDE_LEFT | SPEAKER_SIDE_RIGHT | SPEAKER_STEREO_LEFT | SPEAKER_STEREO_RIGHT)
    Public Const DIGIGRAM_5POINT1_PLUS2 As Boolean = True

    '#define DIGIGRAM_7POINT1_PLUS2          (SPEAKER_FRONT_LEFT | SPEAKER_FRONT_RIGHT | SPEAKER_FRONT_CENTER | SPEAKER_LOW_FREQUENCY | SPEAKER_BACK_LEFT    | SPEAKER_BACK_RIGHT    | SPEAKER_SIDE_LEFT | SPEAKER_SIDE_RIGHT | SPEAKER_STEREO_LEFT | SPEAKER_STEREO_RIGHT)
    Public Const DIGIGRAM_7POINT1_PLUS2 As Boolean = True

#End Region

#End Region

#End Region

#Region " Buffer "
    '---------------------------------------------------------
    'Information complementaires sur un buffer
    '---------------------------------------------------------
    Public Const BUFFER_MISC_NO_INFO As Short = 0
    ''' <summary>
    ''' The circular-buffer flag is bit 28, &amp;H10000000 or 268435456, and BUFFER_MISC_NO_INFO is
    ''' 0. This flag can be ORed with other misc bits without touching the low part of the word.
    ''' </summary>
    Public Const BUFFER_MISC_CIRCULAR_BUFFER As Integer = &H10000000       'Ajoute le 06/11/2007 : Buffer circulaire
    '---------------------------------------------------------
#End Region

#Region " Serveur DHS PCMSOUND01 "
    '---------------------------------------------------------
    'Attributs disponibles dans la structure SDWM_PCCARD_ATTRIBS
    '---------------------------------------------------------
    Public Const PCCARD_EVENT_NOTHING As Short = 0
    ''' <summary>
    ''' The PC-card events and the board events use identical values, 0 to 3, in the same order. A
    ''' handler can therefore treat both groups with one set of branches, as long as it knows which
    ''' kind of event it holds.
    ''' </summary>
    Public Const PCCARD_EVENT_NEW_BOARD As Short = 1
    Public Const PCCARD_EVENT_BOARD_REMOVED As Short = 2
    Public Const PCCARD_EVENT_NO_SUPPORT As Short = 3

    Public Const BOARD_EVENT_NOTHING As Short = 0
    Public Const BOARD_EVENT_NEW_BOARD As Short = 1
    Public Const BOARD_EVENT_BOARD_REMOVED As Short = 2
    Public Const BOARD_EVENT_NO_SUPPORT As Short = 3
    '---------------------------------------------------------
#End Region

#Region " Equalizer "
    '---------------------------------------------------------
    ' Equalization related fields
    '---------------------------------------------------------
    Public Const EQUAL_BASS_BAND As Short = 0
    ''' <summary>
    ''' The bands are indexes 0 to 2, and EQUAL_MAX_BANDS (3) is their count. An array declared as
    ''' (EQUAL_MAX_BANDS - 1) has exactly one slot per band.
    ''' </summary>
    Public Const EQUAL_MEDIUM_BAND As Short = 1
    Public Const EQUAL_TREBLE_BAND As Short = 2
    Public Const EQUAL_MAX_BANDS As Short = 3
#End Region

#Region " Mpeg Equalizer "
    '---------------------------------------------------------
    ' Mpeg equalization related fields
    '---------------------------------------------------------
    Public Const MPEG_EQUAL_BASS_BAND As Short = 0
    ''' <summary>
    ''' The MPEG bands repeat the same 0..2 index layout. MPEG_EQUAL_LEVEL_MIN and
    ''' MPEG_EQUAL_LEVEL_MAX bound a band level to -58..18, and the upper bound equals
    ''' MAX_DIGITAL_LEVEL.
    ''' </summary>
    Public Const MPEG_EQUAL_MEDIUM_BAND As Short = 1
    Public Const MPEG_EQUAL_TREBLE_BAND As Short = 2
    Public Const MPEG_EQUAL_MAX_BANDS As Short = 3
    Public Const MPEG_EQUAL_LEVEL_MIN As Short = -58
    Public Const MPEG_EQUAL_LEVEL_MAX As Short = 18
#End Region

#Region " SRC Pipe implementation "
    '---------------------------------------------------------
    'Definitions standard pour les implementations SRC du Pipe
    '---------------------------------------------------------
    Public Const SRC_DISABLED As Short = 0
    ''' <summary>
    ''' Apart from SRC_DISABLED (0), the quality codes are ordered so that a larger number means
    ''' higher quality: 126 lowest, 127 below standard, 128 standard, 129 above, 130 highest. A
    ''' comparison such as q &gt;= SRC_QUALITY_STANDARD selects standard or better.
    ''' </summary>
    Public Const SRC_QUALITY_STANDARD As Short = 128
    Public Const SRC_QUALITY_BELOW_STANDARD As Short = 127      'Ne doit pas etre visible en API (Toolbox usage only)
    Public Const SRC_QUALITY_ABOVE_STANDARD As Integer = 129      'Permet de cacher les bugs de la HF resample introduits dans le DSP56002 en V531
    Public Const SRC_QUALITY_LOWEST As Short = 126      'Ne doit pas etre visible en API (Toolbox usage only)
    ''' <summary>
    ''' SRC_QUALITY_ABOVE_STANDARD and SRC_QUALITY_HIGHEST are Integer while the rest of the group
    ''' is Short. All five values fit a Short, so a Short variable can hold any of them.
    ''' </summary>
    Public Const SRC_QUALITY_HIGHEST As Integer = 130

#End Region

#Region " RS232, GPIO et VSYNC "

    ''' <summary>
    ''' The ports are zero-based indexes, COM1 being 0 and COM2 being 1. RS232_COM_MAX_NUMBER (2) is
    ''' the count, so a valid index is below it.
    ''' </summary>
    Public Const RS232_COM1 As Short = 0
    Public Const RS232_COM2 As Short = 1
    Public Const RS232_COM_MAX_NUMBER As Short = 2

    ''' <summary>
    ''' The RS232 event codes are 0, 1, 2 and 4. RS232_EVENT_1 and RS232_EVENT_2 are distinct bits
    ''' and can be present together as 3, while RS232_EVENT_NO_SUPPORT takes bit 2.
    ''' </summary>
    Public Const RS232_EVENT_NOTHING As Short = 0
    Public Const RS232_EVENT_1 As Short = 1
    Public Const RS232_EVENT_2 As Short = 2
    Public Const RS232_EVENT_NO_SUPPORT As Short = 4

    ''' <summary>
    ''' The receipt events reuse 1 and 2, and the TELL_RS232_BEGIN_RECEIPT and
    ''' TELL_RS232_END_RECEIPT notifications further down carry 12 and 13. A receipt-event value and
    ''' a notification type therefore need separate fields.
    ''' </summary>
    Public Const RS232_BEGIN_RECEIPT_EVENT As Short = 1
    Public Const RS232_END_RECEIPT_EVENT As Short = 2

    ''' <summary>
    ''' The baud limits are 300 and 153600. The upper bound exceeds the Short maximum of 32767,
    ''' which is why it is Integer. A requested rate such as 115200 lies inside the range and
    ''' likewise needs an Integer, as PmdwBaudValue of TOOLRs232Open is.
    ''' </summary>
    Public Const RS232_MIN_BAUD_VALUE As Short = 300
    Public Const RS232_MAX_BAUD_VALUE As Integer = 153600

    ''' <summary>
    ''' Parity uses the codes 0 to 2, none, even and odd, and one is chosen at a time.
    ''' </summary>
    Public Const RS232_PARITY_NONE As Short = 0
    Public Const RS232_PARITY_EVEN As Short = 1
    Public Const RS232_PARITY_ODD As Short = 2

    ''' <summary>
    ''' Flow control uses the codes 0 to 2, with none as the Short default, and one is chosen at a
    ''' time.
    ''' </summary>
    Public Const RS232_CONTROL_FLOW_NONE As Short = 0
    Public Const RS232_CONTROL_FLOW_HARD As Short = 1
    Public Const RS232_CONTROL_FLOW_XON_XOFF As Short = 2

    ''' <summary>
    ''' GPIO read and write access are bits 1 and 2, and programmable is 4. Read plus write as bits
    ''' is 3, the same number TOOL_GPIO_FULLDUPLEX holds further down. GPIO_FULLDUPLEX_ACCESS here
    ''' is a Boolean True and converts to -1 in a numeric expression.
    ''' </summary>
    Public Const GPIO_READ_ACCESS As Short = 1
    Public Const GPIO_WRITE_ACCESS As Short = 2
    Public Const GPIO_FULLDUPLEX_ACCESS As Boolean = True
    Public Const GPIO_PROGRAMMABLE_ACCESS As Short = 4

    ''' <summary>
    ''' The time-unit codes 0 to 2 run from ticks to invalid. VSYNC_TIME_UNIT_INVALID (2) sits just
    ''' past the two usable units.
    ''' </summary>
    Public Const VSYNC_FROM_INTERNAL_CONNECTOR As Short = 1
    Public Const VSYNC_TIME_UNIT_TICKS As Short = 0
    Public Const VSYNC_TIME_UNIT_MICRO_SECOND As Short = 1
    Public Const VSYNC_TIME_UNIT_INVALID As Short = 2

#End Region

#Region " Affichage DHS "

#Region " Valeurs possibles pour wDisplay "
    ''' <summary>
    ''' DISP_LAST_MODE equals DISP_NEW_MODE (1), so a display mode is in range when it lies in
    ''' 0..DISP_LAST_MODE.
    ''' </summary>
    Public Const DISP_OLD_MODE As Short = 0
    Public Const DISP_NEW_MODE As Short = 1
    Public Const DISP_LAST_MODE As Short = 1
#End Region
#End Region
#End Region

#Region " Definition des configurations de DHS "
    ''' <summary>
    ''' APP_INFO_EX_DHS is the single bit &amp;H4, so it can be ORed with other application-info
    ''' bits.
    ''' </summary>
    Public Const APP_INFO_EX_DHS As Integer = &H4
#End Region

#End Region

#Region " Informations on PCX Setup "

#Region " Options de configuration PCX Bios "

    ''' <summary>
    ''' DISABLE_INPUT_CONSISTENCY and UER_DISABLE_INPUT_CONSISTENCY are the same bit, &amp;H1, and
    ''' VALID_CARD_NUMBER is &amp;H2. Setting both options gives 3.
    ''' </summary>
    Public Const DISABLE_INPUT_CONSISTENCY As Integer = &H1       'Disable Digital Input consistency check (SPDIF)
    Public Const UER_DISABLE_INPUT_CONSISTENCY As Integer = &H1
    Public Const VALID_CARD_NUMBER As Integer = &H2

#End Region

#Region " UART "

#Region " Device "
    ''' <summary>
    ''' The TOOL_ port numbering is zero-based and continues further down, with COM2 as 1 up to
    ''' COM10 as 9.
    ''' </summary>
    Public Const TOOL_RS232_COM1 As Short = 0
#End Region

#Region " Buffer de traitement provenant du com "

    ''' <summary>
    ''' The sync and async data bits are 1 and 4, so both together give 5. They differ from
    ''' IN_PROPERTIES_UER_SYNC (2) and IN_PROPERTIES_UER_ASYNC (4), so the two groups cannot be
    ''' swapped for each other.
    ''' </summary>
    Public Const UER_SYNC_DATA As Integer = &H1
    Public Const UER_ASYNC_DATA As Integer = &H4


#End Region

#End Region

#End Region

#Region " Erreurs renvoyees par les driver et tools "

    ''' <summary>
    ''' SUCCESS is 0, which has the error bit clear and every field below set to zero. A warning
    ''' also keeps ERROR_MASK clear but sets a source, class or code, so it differs from SUCCESS
    ''' while (status And ERROR_MASK) = 0 still holds.
    ''' </summary>
    Public Const SUCCESS As Short = 0

#Region " Composition d'un Code Erreur "

    ''' <summary>
    ''' A status splits into four fields: bit 15 is error, bits 11 to 14 are source, bits 8 to 10
    ''' are class, and bits 0 to 7 are code. For &amp;HA503: And ERROR_MASK gives &amp;H8000, an
    ''' error; And SOURCE_MASK gives &amp;H2000, E_SOURCE_DRV; And CLASS_MASK gives &amp;H500,
    ''' E_CLASS_BAD_SPECIFIC_PARAMETER; And CODE_MASK gives 3.
    ''' </summary>
    Public Const ERROR_MASK As Integer = &H8000

    ''' <summary>
    ''' The four base sources are one bit each, from &amp;H800 to &amp;H4000, and the other sources
    ''' are combinations of them. E_SOURCE_AUDIO is &amp;H1800, E_SOURCE_VPCX is &amp;H2800,
    ''' E_SOURCE_DISPATCHER is &amp;H3000 and E_SOURCE_COBRANET is &amp;H3800.
    ''' </summary>
    Public Const SOURCE_MASK As Integer = &H7800
    Public Const E_SOURCE_BOARD As Integer = &H4000
    Public Const E_SOURCE_DRV As Integer = &H2000
    Public Const E_SOURCE_API As Integer = &H1000
    Public Const E_SOURCE_TOOLS As Integer = &H800
    ''' <summary>
    ''' Because combined sources contain base bits, a source must be compared as a whole field.
    ''' &amp;H1800 And E_SOURCE_API is non-zero, so a test with And for API also matches AUDIO.
    ''' (status And SOURCE_MASK) = E_SOURCE_API matches API alone.
    ''' </summary>
    Public Const E_SOURCE_AUDIO As Integer = (E_SOURCE_TOOLS Or E_SOURCE_API)
    Public Const E_SOURCE_VPCX As Integer = (E_SOURCE_TOOLS Or E_SOURCE_DRV)    'Valid from TOOLS 5.12.23
    Public Const E_SOURCE_DISPATCHER As Integer = (E_SOURCE_API Or E_SOURCE_DRV)    'Valid from TOOLS 5.12.25
    Public Const E_SOURCE_COBRANET As Integer = (E_SOURCE_DISPATCHER Or E_SOURCE_TOOLS)   'Valid from TOOLS 5.27.31

    ''' <summary>
    ''' E_SOURCE_USER equals SOURCE_MASK, &amp;H7800, with all four source bits set. It is therefore
    ''' the largest source value, and it cannot be confused with any of the combinations above, none
    ''' of which sets all four bits.
    ''' </summary>
    Public Const E_SOURCE_USER As Integer = (SOURCE_MASK)

    ''' <summary>
    ''' CLASS_MASK spans bits 8 to 10, eight classes, and CODE_MASK spans bits 0 to 7, so each class
    ''' holds 256 codes from 0 to &amp;HFF.
    ''' </summary>
    Public Const CLASS_MASK As Integer = &H700
    Public Const CODE_MASK As Integer = &HFF

#Region " Warning/Error/Fatal "
    ''' <summary>
    ''' An error status has bit 15 set. Held in a 16-bit Short, such as the return of
    ''' TOOLGetLastError, it is negative: &amp;HA503 is -23293. Widening that Short to Integer
    ''' sign-extends it to &amp;HFFFFA503, which leaves the results of ERROR_MASK, SOURCE_MASK,
    ''' CLASS_MASK and CODE_MASK unchanged.
    ''' </summary>
    Public Const ERROR_VALUE As Integer = &H8000
    Public Const WARNING_VALUE As Integer = &H0

    ''' <summary>
    ''' The class values step by &amp;H100 from general (0) to &amp;H700. Recovering a class index
    ''' is a matter of masking and dividing: (&amp;HA503 And CLASS_MASK) \ &amp;H100 gives 5.
    ''' </summary>
    Public Const E_CLASS_GENERAL As Integer = &H0
    Public Const E_CLASS_INVALID_CMD As Integer = &H100
    Public Const E_CLASS_INVALID_STD_OBJECT As Integer = &H200
    Public Const E_CLASS_RSRC_IMPOSSIBLE As Integer = &H300
    Public Const E_CLASS_WRONG_CONTEXT As Integer = &H400
    Public Const E_CLASS_BAD_SPECIFIC_PARAMETER As Integer = &H500
    Public Const E_CLASS_REAL_TIME_ERROR As Integer = &H600
    ''' <summary>
    ''' E_CLASS_DIRECTSHOW and E_CLASS_FREE share &amp;H700, so a status in class 7 matches both
    ''' names.
    ''' </summary>
    Public Const E_CLASS_DIRECTSHOW As Integer = &H700
    Public Const E_CLASS_FREE As Integer = &H700

#End Region

#Region " Codes des codes standard WA_ EA_ ED_ EB_ "
    '********************************************************
    '/* Warning/Error/Fatal generic errors (Class 0)         */
    '/**** Used by VPCX dispatcher Dbutil functions ****/
    '********************************************************
#Region "WA_ generic warnings "
    ''' <summary>
    ''' Every name in this warning group is declared Boolean True. In a numeric comparison each
    ''' converts to -1, so all of them equal one another and none matches a 16-bit status composed
    ''' with the masks above.
    ''' </summary>
    Public Const WA_GN As Boolean = True

    Public Const WA_MORE_DATA As Boolean = True ' */ Some data are not given
    Public Const WA_NO_MORE_DATA As Boolean = True ' */ no more data are available
    Public Const WA_ESTIMATED_VALUE As Boolean = True
    Public Const WA_GENERIC_WARNING As Boolean = True
#End Region

#Region " EA_ generic errors"

    ''' <summary>
    ''' The generic errors follow the same pattern, each declared as Boolean True. In an If test any
    ''' of these names is True, so a branch on the name alone is always taken.
    ''' </summary>
    Public Const EA_GN As Boolean = True
    Public Const EA_DRIVER_NOT_LOADED As Boolean = True   'DCxInitialize
    Public Const EA_UNKNOWN_MEMORY_TYPE As Boolean = True 'DCxLoadDspAndStart
    Public Const EA_USE_XMS_MEMORY_IMPOSSIBLE As Boolean = True 'DCxLoadDspAndStart 
    Public Const EA_CANT_TAKE_MUTEX As Boolean = True 'DCxDispatcherSend
    Public Const EA_VERSION_MISMATCH As Boolean = True ' * / Driver incompatible with DCx dll version 
    Public Const EA_FILE_CORRUPTED As Boolean = True 'DCxWriteHpi
    Public Const EA_DLL_NOT_LOADED As Boolean = True 'On NT dispatching (under construction)
    Public Const EA_UNKNOWN_BOARD As Boolean = True
    Public Const EA_CREATE_THREAD_FAILED As Boolean = True
    Public Const EA_FEATURE_NOT_AUTHORIZED As Boolean = True
    Public Const EA_TOO_MUCH_DATA As Boolean = True
    Public Const EA_COMMAND_NOT_AVAILABLE As Boolean = True

#End Region

#Region " ED_ errors related to direct driver access "

    ''' <summary>
    ''' WA_COMMAND_NOT_AVAILABLE shares this form; as Boolean True it converts to -1 in any numeric
    ''' expression.
    ''' </summary>
    Public Const WA_COMMAND_NOT_AVAILABLE As Boolean = True

#Region " ED_ IC errors "

    Public Const WA_IC As Boolean = True
    Public Const EA_IC As Boolean = True   '/*IC*/                 /*(01 -> 12)*/

#End Region

#End Region

#Region " ED_ ISO Errors "

    ''' <summary>
    ''' The ISO warnings and errors keep the Boolean True form. Comparing two of them, for example
    ''' EA_INVALID_PIPE = EA_INVALID_BUFFER, gives True.
    ''' </summary>
    Public Const WA_ISO As Boolean = True

    Public Const WA_INVALID_PARAMETER As Boolean = True

    Public Const EA_ISO As Boolean = True

    Public Const EA_INVALID_BUFFER As Boolean = True
    Public Const EA_INVALID_PCX_HANDLE As Boolean = True
    Public Const EA_INVALID_PIPE As Boolean = True
    Public Const EA_INVALID_PARAMETER As Boolean = True
    Public Const EA_INVALID_DATA_LENGTH As Boolean = True
    Public Const EA_INVALID_FUNCTION As Boolean = True

#End Region

#Region " ED_ RI errors "

    ''' <summary>
    ''' The allocation errors here, like the rest of these groups, are Boolean True, so their
    ''' distinct meanings exist only in the names.
    ''' </summary>
    Public Const EA_RI As Boolean = True
    Public Const EA_ALLOCATE_ASYNC_IMPOSSIBLE As Boolean = True '(04) WPxSupport WPxAllocate
    Public Const EA_ALLOCATE_CMD_BLK_IMPOSSIBLE As Boolean = True '(05) WPxSupport WPxAllocate
    Public Const EA_ALLOCATE_MEMORY_IMPOSSIBLE As Boolean = True '(06 -> 08) WPxSupport WPxAllocate
#End Region

#Region " ED_ WCC Errors "

    ''' <summary>
    ''' The refusal errors are again Boolean True, and each converts to -1 in a numeric comparison.
    ''' </summary>
    Public Const EA_WCC As Boolean = True
    Public Const EA_BUFFER_REFUSED As Boolean = True '/*WCC_EDF_BUFFER_REFUSED*/
    Public Const EA_WAIT_REQUEST_REFUSED As Boolean = True '/*WCC_EDF_WAIT_REQUEST_REFUSED*/
    Public Const EA_LOAD_DSP_REFUSED As Boolean = True 'requette refuse lors du telechargement du dsp
    Public Const EA_SET_OEM_DLL_REFUSED As Boolean = True 'requette refuse lors du set OEM custom dll
#End Region

#End Region

#Region "  ED_ WSP Errors  "

    ''' <summary>
    ''' The WSP warning and error names repeat the Boolean True form.
    ''' </summary>
    Public Const WA_WSP As Boolean = True
    '  /*(11 -> 13)*/      
    Public Const WA_LEVEL_OUT_OF_RANGE As Boolean = True
    Public Const WA_PARAMETER_ADJUSTED As Boolean = True

    Public Const EA_WSP As Boolean = True
    '/*(14 -> 20)*/
    Public Const EA_APPLICATION_NAME_SIZE As Boolean = True
    Public Const EA_BAD_SYNC_SOURCE As Boolean = True
    Public Const EA_OPEN_FILE_IMPOSSIBLE As Boolean = True

    Public Const EA_READ_FILE_IMPOSSIBLE As Boolean = True
    Public Const EA_FILE_TOO_LARGE As Boolean = True
    Public Const EA_BAD_STREAM_NUMBER As Boolean = True

    Public Const EA_BAD_AUDIO_NUMBER As Boolean = True
    Public Const EA_BAD_EFFECT_ID As Boolean = True
    Public Const EA_BAD_FREQUENCY_VALUE As Boolean = True

    Public Const EA_MODE_NOT_AVAILABLE As Boolean = True
    Public Const EA_CONTEXT_NOT_AVAILABLE As Boolean = True
    Public Const EA_BAD_EFFECT_PARAMETER As Boolean = True
    Public Const EA_BAD_DSP_FEATURES As Boolean = True

    Public Const EA_BAD_PLAY_FORMATS As Boolean = True
    Public Const EA_BAD_RECORD_FORMATS As Boolean = True
    Public Const EA_BAD_PLAY_EFFECTS As Boolean = True
    Public Const EA_BAD_RECORD_EFFECTS As Boolean = True
    Public Const EA_BAD_SOUND_FORMAT As Boolean = True
    Public Const EA_BAD_TIME_CODE_NUMBER As Boolean = True
    Public Const EA_BAD_BAND_NUMBER As Boolean = True
    Public Const EA_BAD_OEM_ID As Boolean = True

    Public Const EA_INVALID_POINTER As Boolean = True
    Public Const EA_BAD_MULTICHANNEL_FORMAT As Boolean = True

#End Region

#Region " ED_ DirectShow(DS) "

    ''' <summary>
    ''' The DirectShow errors are Boolean True as well. The hex numbers in the trailing comments are
    ''' part of those comments and are not the values of the constants.
    ''' </summary>
    Public Const EA_DS As Boolean = True                                'none
    Public Const EA_SRCFILTER_INSTANCIATION_FAILED As Boolean = True    '( 01 )     
    Public Const EA_DECODMIX_INSTANCIATION_FAILED As Boolean = True     '( 02 )
    Public Const EA_RNDFILTER_INSTANCIATION_FAILED As Boolean = True    '( 03 )     
    Public Const EA_EFFECT_INSTANCIATION_FAILED As Boolean = True       '( 04 )   
    Public Const EA_DECFILTER_INSTANCIATION_FAILED As Boolean = True    '( 05 )  
    Public Const EA_CODFILTER_INSTANCIATION_FAILED As Boolean = True    '( 06 )  
    Public Const EA_CANNOT_GET_INTERFACE As Boolean = True              '( 07 )  
    Public Const EA_FILTER_GRAPH_ERROR As Boolean = True                '( 08 )   
    Public Const EA_NO_WAVE_DRIVER As Boolean = True                    '( 09 )
    Public Const EA_SRCFILTER_RUNTIME_ERROR As Boolean = True           '( 0A )
    Public Const EA_DECODMIX_RUNTIME_ERROR As Boolean = True            '( 0B )
    Public Const EA_RNDFILTER_RUNTIME_ERROR As Boolean = True           '( 0C )
    Public Const EA_FCFILTER_RUNTIME_ERROR As Boolean = True            '( 0D )
    Public Const EA_DEINTERLEAVEFILTER_INSTANCIATION_FAILED As Boolean = True  '( 0E )
    Public Const EA_INTERLEAVEFILTER_INSTANCIATION_FAILED As Boolean = True    '( 0F )
    Public Const EA_MPEGCODER_RUNTIME_ERROR As Boolean = True           '( 10 )
    Public Const EA_PCCODERMPEG_RUNTIME_ERROR As Boolean = True         '( 11 )
    Public Const EA_PCMCODER_RUNTIME_ERROR As Boolean = True            '( 12 )
    Public Const EA_EFFECT_NOT_FOUND As Boolean = True                  '( 13 )
    Public Const EA_AACCODER_RUNTIME_ERROR As Boolean = True            '( 14 )
    Public Const EA_WMACODER_RUNTIME_ERROR As Boolean = True            '( 15 )

#End Region

#Region " ED_ Runtime Control Errors"

    ''' <summary>
    ''' The runtime warnings and errors below keep the Boolean True form.
    ''' </summary>
    Public Const WA_RT As Boolean = True 'WA_RT
    ' (01) Start oder stop differe annulee car pipe sans file  
    Public Const WA_CANNOT_CANCEL As Boolean = True

    ''' <summary>
    ''' The driver errors from ED_GN onward are each Boolean True.
    ''' </summary>
    Public Const ED_GN As Boolean = True
    Public Const ED_CONCURRENCY As Boolean = True
    Public Const ED_DSP_CRASHED As Boolean = True
    Public Const ED_UNKNOWN_BOARD As Boolean = True
    Public Const ED_NOT_INSTALLED As Boolean = True
    '/*  Only for wdm implementation */
    Public Const ED_CANNOT_OPEN_SVC_MANAGER As Boolean = True
    Public Const ED_CANNOT_READ_REGISTRY As Boolean = True
    Public Const ED_DSP_VERSION_MISMATCH As Boolean = True
    Public Const ED_UNAVAILABLE_FEATURE As Boolean = True
    Public Const ED_CANCELLED As Boolean = True ' * / This operation has been cancelled 
    Public Const ED_NO_RESPONSE_AT_IRQA As Boolean = True
    Public Const ED_INVALID_ADDRESS As Boolean = True
    Public Const ED_DSP_CORRUPTED As Boolean = True ' * / dsp allready running 
    Public Const ED_PENDING_OPERATION As Boolean = True ' * / Last operation mut be finish 

#Region "    /* Net Buffer */ "

    'Gestion des buffers network pour les cartes NCX16/NCX04
    Public Const ED_NET_ALLOCATE_MEMORY_IMPOSSIBLE As Boolean = True
    ''' <summary>
    ''' The network buffer errors are Boolean True.
    ''' </summary>
    Public Const ED_NET_REGISTER_ERROR As Boolean = True
    Public Const ED_NET_THREAD_ERROR As Boolean = True
    Public Const ED_NET_OPEN_ERROR As Boolean = True
    Public Const ED_NET_CLOSE_ERROR As Boolean = True

    Public Const ED_NET_NO_MORE_PACKET As Boolean = True
    Public Const ED_NET_NO_MORE_BUFFER As Boolean = True

    Public Const ED_NET_SEND_ERROR As Boolean = True
    Public Const ED_NET_RECEIVE_ERROR As Boolean = True
    Public Const ED_NET_WRONG_MSG_SIZE As Boolean = True

    Public Const ED_NET_WAIT_ERROR As Boolean = True
    Public Const ED_NET_EEPROM_ERROR As Boolean = True

#End Region

    'Rs232
    Public Const ED_INVALID_RS232_COM_NUMBER As Boolean = True
    ''' <summary>
    ''' The RS232 and GPIO errors are Boolean True. Opening and closing errors come in pairs,
    ''' ALREADY_OPENED and NOT_OPENED.
    ''' </summary>
    Public Const ED_INVALID_RS232_INIT As Boolean = True

    '   /*defaultVal Card force by OEM file call It's the only way to remove this info to SDW */
    Public Const ED_FILE_ERROR As Boolean = True

    'Gpio
    Public Const ED_INVALID_GPIO_CMD As Boolean = True

    Public Const ED_RS232_ALREADY_OPENED As Boolean = True
    Public Const ED_RS232_NOT_OPENED As Boolean = True

    Public Const ED_GPIO_ALREADY_OPENED As Boolean = True
    Public Const ED_GPIO_NOT_OPENED As Boolean = True

    'Rcx
    Public Const ED_REGISTRY_ERROR As Boolean = True
    ''' <summary>
    ''' The read-file errors are Boolean True.
    ''' </summary>
    Public Const ED_INVALID_SERVICE As Boolean = True
    Public Const ED_READ_FILE_ALREADY_OPENED As Boolean = True  ' * / read file already opened 
    Public Const ED_READ_FILE_INVALID_COMMAND As Boolean = True ' * / invalid command 
    Public Const ED_READ_FILE_INVALID_PARAMETER As Boolean = True  ' * / invalid parameter 
    Public Const ED_READ_FILE_ALREADY_CLOSED As Boolean = True   ' * / read file already closed 
    Public Const ED_READ_FILE_NO_INFORMATION As Boolean = True   ' * / no information available 
    Public Const ED_READ_FILE_INVALID_HANDLE As Boolean = True   ' * / invalid file handle 
    Public Const ED_READ_FILE_END_OF_FILE As Boolean = True ' * / end of file reached 
    Public Const ED_READ_FILE_ERROR As Boolean = True ' * / error accessing file 

    ''' <summary>
    ''' The DSP crash variants are Boolean True.
    ''' </summary>
    Public Const ED_DSP_CRASHED_EXC_DSPSTACK_OVERFLOW As Boolean = True
    Public Const ED_DSP_CRASHED_EXC_SYSSTACK_OVERFLOW As Boolean = True
    Public Const ED_DSP_CRASHED_EXC_ILLEGAL As Boolean = True
    Public Const ED_DSP_CRASHED_EXC_TIMER_REENTRY As Boolean = True
    Public Const ED_DSP_CRASHED_EXC_FATAL_ERROR As Boolean = True

    'Rcx Flash card
    Public Const ED_FLASH_PCCARD_NOT_PRESENT As Boolean = True
    Public Const ED_NO_CURRENT_CLOCK As Boolean = True

#End Region

#Region "  ED_ Warning Codes of codes  "

    ''' <summary>
    ''' The WD_ warnings are Boolean True.
    ''' </summary>
    Public Const WD_GN As Boolean = True 'TBR002
    Public Const WD_MORE_DATA As Boolean = True 'More data than expected
    Public Const WD_NO_MORE_DATA As Boolean = True 'No more data
    Public Const WD_DSP_VERSION_MISMATCH As Boolean = True
    Public Const WD_IBL_CLIPPED As Boolean = True
    Public Const WD_FLASH_CARD_REINSERTED As Boolean = True

#End Region

#Region " ED_ IC Errors "
    ''' <summary>
    ''' The invalid-command family errors, FAM1 to FAM13, are Boolean True.
    ''' </summary>
    Public Const ED_IC As Boolean = True '/*IC*/                 /*(01 -> 12)*/
    Public Const ED_INVALID_FAM As Boolean = True
    Public Const ED_INVALID_CMD_FAM1 As Boolean = True
    Public Const ED_INVALID_CMD_FAM2 As Boolean = True
    Public Const ED_INVALID_CMD_FAM3 As Boolean = True
    Public Const ED_INVALID_CMD_FAM4 As Boolean = True
    Public Const ED_INVALID_CMD_FAM5 As Boolean = True
    Public Const ED_INVALID_CMD_FAM6 As Boolean = True
    Public Const ED_INVALID_CMD_FAM7 As Boolean = True
    Public Const ED_INVALID_CMD_FAM8 As Boolean = True
    Public Const ED_INVALID_CMD_FAM9 As Boolean = True
    Public Const ED_INVALID_CMD_FAM10 As Boolean = True
    Public Const ED_INVALID_CMD_FAM11 As Boolean = True
    Public Const ED_INVALID_CMD_FAM12 As Boolean = True
    Public Const ED_INVALID_CMD_FAM13 As Boolean = True

#End Region

#Region " ED_ Iso Errors "
    'Iso errors (not instanced see ERROR_DESCRIPTOR)
    Public Const ED_ISO As Boolean = True

    ''' <summary>
    ''' The ISO driver errors are Boolean True.
    ''' </summary>
    Public Const ED_INVALID_PCX_HANDLE As Boolean = True
    Public Const ED_INVALID_PIPE As Boolean = True
    Public Const ED_INVALID_STREAM As Boolean = True
    Public Const ED_INVALID_PIPE_AUDIO As Boolean = True
    Public Const ED_INVALID_BUFFER As Boolean = True

    Public Const ED_INVALID_DSP_SOFTWARE As Boolean = True
    Public Const ED_INVALID_BOARD As Boolean = True
    Public Const ED_INVALID_DSP As Boolean = True
    Public Const ED_INVALID_BOARD_AUDIO As Boolean = True

    Public Const ED_INVALID_FREQUENCY As Boolean = True

#End Region

#Region "ED_ RI Errors"

    ''' <summary>
    ''' The RI warnings and errors are Boolean True.
    ''' </summary>
    Public Const WD_RI As Boolean = True
    ' * / The buffer allocation has good sizes but underallocate(Nb Config file request)  
    Public Const WD_UNDER_ALLOCATE_BUFFER As Boolean = True
    ' * / The reply is truncated (use WDxGetLastErrorExtraInfo to get exact size needed) 
    Public Const WD_REPLY_TRUNCATED As Boolean = True

    Public Const ED_RI As Boolean = True
    Public Const ED_DECL_APP_IMPOSSIBLE As Boolean = True '/* RiDeclApp */
    Public Const ED_SET_CLOCK_IMPOSSIBLE As Boolean = True '/*(02) RiSetClock*/
    Public Const ED_ALLOCATE_BUFFER_IMPOSSIBLE As Boolean = True    '/* RiAllocateBuffer */
    Public Const ED_ALLOCATE_AUDIO_IMPOSSIBLE As Boolean = True
    Public Const ED_LOAD_DSP_IMPOSSIBLE As Boolean = True  '/* RiLoadDsp */
    Public Const ED_REQUEST_BLOC_TOO_SHORT As Boolean = True  '/* RiAddRequest(03)*/
    Public Const ED_ALLOCATE_STREAM_IMPOSSIBLE As Boolean = True
    Public Const ED_REPLY_BLOC_TOO_SHORT As Boolean = True '/* RiReadReply (02)*/
    Public Const ED_ALLOCATE_MEMORY_IMPOSSIBLE As Boolean = True

    '/* Second error version for Async Com */
    Public Const ED_NON_COBRANET_CLOCK_REFUSED As Boolean = True
    Public Const ED_NON_ETHERSOUND_CLOCK_REFUSED As Boolean = True

#End Region

#Region " ED_ WCC Errors "

    ''' <summary>
    ''' The WCC warnings and errors are Boolean True.
    ''' </summary>
    Public Const WD_WCC As Boolean = True

    Public Const WD_PRIVATE_DATA As Boolean = True 'TBR002 /*WCC_EDF_PRIVATE_DATA*/
    Public Const WD_NO_HARDWARE_SUPPORT As Boolean = True '/* Software only supported*/
    ' /* Warning in case of Cobranet clock selection with other clock setting request */
    Public Const WD_COBRANET_CLOCK_SELECTED As Boolean = True
    Public Const WD_AUDIO_MANAGED_BY_CONSOLE As Boolean = True '/* Audio is declared as managed by console */

    Public Const ED_WCC As Boolean = True
    Public Const ED_USE_DSP_REFUSED As Boolean = True
    Public Const ED_FREE_DSP_REFUSED As Boolean = True
    Public Const ED_SUPPRESS_PIPE_REFUSED As Boolean = True
    Public Const ED_SET_CLOCK_REFUSED As Boolean = True
    Public Const ED_DIFFERED_CMD_REFUSED As Boolean = True
    Public Const ED_SET_CLOCK_THESEPIPES_REFUSED As Boolean = True
    Public Const ED_MANY_PIPES_REFUSED As Boolean = True
    Public Const ED_MANY_AUDIOS_REFUSED As Boolean = True
    Public Const ED_SET_PIPE_SOURCE_REFUSED As Boolean = True
    Public Const ED_CONTEXT_REFUSED As Boolean = True

#End Region

#Region " ED_ Differed command Errors Start/Stop "

    ''' <summary>
    ''' The deferred start errors are Boolean True.
    ''' </summary>
    Public Const ED_START_IN_PROGRESS As Boolean = True
    Public Const ED_START_ON_TIME_CODE_IN_PROGRESS As Boolean = True
    Public Const ED_START_ON_VSYNC_IN_PROGRESS As Boolean = True

#End Region

#Region "ED_ WSP Errors "
    ''' <summary>
    ''' The WSP driver errors are Boolean True.
    ''' </summary>
    Public Const ED_AUDIO_MANAGED_BY_DHS_PANEL As Boolean = True
    Public Const ED_CLOCK_MANAGED_BY_DHS_PANEL As Boolean = True

    Public Const ED_WSP As Boolean = True
    Public Const ED_APPLICATION_NAME_SIZE As Boolean = True
    Public Const ED_UNKNOWN_APPLICATION_ATTRIB As Boolean = True
    Public Const ED_UNKNOWN_PIPE_ATTRIB As Boolean = True
    Public Const ED_UNKNOWN_AUDIO_ATTRIB As Boolean = True
    Public Const ED_INCOMPATIBLE_PIPE_AUDIO_ATTRIB As Boolean = True
    Public Const ED_FORMAT_NOT_SUPPORTED As Boolean = True
    Public Const ED_LEVEL_OUT_OF_RANGE As Boolean = True
    Public Const ED_CLOCK_UER_BOARD As Boolean = True
    Public Const ED_BAD_UER_FREQUENCY As Boolean = True
    Public Const ED_BAD_UER_MODE As Boolean = True
    Public Const ED_BAD_CLOCK_FREQUENCY As Boolean = True
    Public Const ED_BAD_VALIDATION_MASK As Boolean = True
    Public Const ED_BAD_SOURCE As Boolean = True
    Public Const ED_CLOCK_WORD_CLOCK_BOARD As Boolean = True
    Public Const ED_CONTEXT_NOT_FOUND As Boolean = True
    Public Const ED_CMD_MUST_BE_DIFFERED As Boolean = True '(16)
    Public Const ED_CLOCK_PROGRAMMABLE_CLOCK_BOARD As Boolean = True
    Public Const ED_BAD_UER_EXTRA_PARAM As Boolean = True 'PL29903
    Public Const ED_SRC_UNAVAILABLE As Boolean = True

#End Region

#Region " WD_ RT Warning "

    ''' <summary>
    ''' The runtime clock warnings are Boolean True.
    ''' </summary>
    Public Const WD_RT As Boolean = True 'WD_RT
    ' * / Clock capture loss 
    Public Const WD_UER_FREQUENCY_MODIFICATION As Boolean = True
    Public Const WD_WORD_CLOCK_FREQUENCY_MODIFICATION As Boolean = True
    Public Const WD_UER_CLOCK_LOST As Boolean = True
    Public Const WD_EXTERNAL_CLOCK_LOST As Boolean = True
    ' * / The clock source is assigned to another source 
    Public Const WD_SRC_ASSIGNED As Boolean = True
    Public Const WD_CANNOT_CANCEL As Boolean = True '/* Impossible to cancel, command already release*/
#End Region

#Region " ED_ RT Errors "

    ''' <summary>
    ''' The runtime driver errors are Boolean True.
    ''' </summary>
    Public Const ED_RT As Boolean = True 'E_DQM NoId
    ' * / Dsp timed out: check that dsp is running or that interrupt are not masked 
    Public Const ED_DSP_TIMED_OUT As Boolean = True
    Public Const ED_DSP_CHK_TIMED_OUT As Boolean = True
    Public Const ED_STREAM_OVERRUN As Boolean = True
    ' *   a command has been received before the previous command has finished *
    Public Const ED_DSP_BUSY As Boolean = True
    Public Const ED_DSP_SEMAPHORE_TIME_OUT As Boolean = True ' * / Need reboot 
    Public Const ED_BOARD_TIME_OUT As Boolean = True ' * / Need reboot 
    Public Const ED_XILINX_ERROR As Boolean = True 'TBV002/2
    ' * / New error code for MixArt_is_OK ethersound interface firmware is not qualified 
    Public Const ED_COBRANET_ITF_NOT_RESPONDING As Boolean = True


#End Region

#Region " EA_ Audio Error "

#Region "  Errors generiques  "

#Region " EB_ Generic "
    ''' <summary>
    ''' The EB_ groups that follow all use the Boolean True form.
    ''' </summary>
    Public Const EB_GN As Boolean = True
#End Region

#Region " EB_ Warning: Invalid command Errors "
    Public Const WB_IC As Boolean = True

    'Warning generiques sur les fonctions
    Public Const WB_COMMAND_NOT_IMPLEMENTED_YET As Boolean = True

#End Region

#Region "  EB_ Error: Invalid command Errors  "

    Public Const EB_IC As Boolean = True

#Region " EB_ ISO Errors "
    Public Const EB_INVALID_COMMAND As Boolean = True
    Public Const EB_ISO As Boolean = True
    Public Const EB_INVALID_EFFECT As Boolean = True
    Public Const EB_INVALID_PIPE As Boolean = True
    Public Const EB_INVALID_STREAM As Boolean = True
    Public Const EB_INVALID_AUDIO As Boolean = True
#End Region

#Region " EB_ RI Errors "

    ''' <summary>
    ''' The RI board warnings are Boolean True.
    ''' </summary>
    Public Const WB_RI As Boolean = True ' '(01) below
    ' * / differed command will not execute as expected 
    Public Const WB_LOW_DIFFERED_COMMAND As Boolean = True
    ' * / this command will not execute notification 
    Public Const WB_COMMAND_WILL_NOT_BE_NOTIFIED As Boolean = True
    ' * / next command will not execute with notification because of Set Clock differed (dsp 48a only) 
    Public Const WB_WILL_NOT_BE_NOTIFIED As Boolean = True
    ' * / Previous status notify not read by application, back to old status (only this one) 
    Public Const WB_PREVIOUS_STATUS_DIALOG_IMPOSSIBLE As Boolean = True
    ' * / Status is too big, part is ignored 
    Public Const WB_STATUS_TOO_BIG As Boolean = True

    ''' <summary>
    ''' The RI board errors are Boolean True.
    ''' </summary>
    Public Const EB_RI As Boolean = True
    Public Const EB_ALLOCATE_ALL_STREAM_TRANSFERT_BUFFERS_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_PIPE_SAMPLE_BUFFER_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_MEM_STREAM_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_MEM_PIPE_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_DIFFERED_CMD_IMPOSSIBLE As Boolean = True
    Public Const EB_TOO_MANY_DIFFERED_CMD As Boolean = True
    Public Const EB_RBUFFERS_TABLE_OVERFLOW As Boolean = True
    Public Const EB_ALLOCATE_EFFECTS_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_EFFECT_POS_IMPOSSIBLE As Boolean = True
    Public Const EB_RBUFFER_NOT_AVAILABLE As Boolean = True
    Public Const EB_ALLOCATE_CONTEXT_LIII_IMPOSSIBLE As Boolean = True
    Public Const EB_STATUS_DIALOG_IMPOSSIBLE As Boolean = True
    Public Const EB_CONTROL_CMD_IMPOSSIBLE As Boolean = True
    Public Const EB_STATUS_SEND_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_PIPE_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_STREAM_IMPOSSIBLE As Boolean = True
    Public Const EB_ALLOCATE_AUDIO_IMPOSSIBLE As Boolean = True
    Public Const EB_CLOCK_ALREADY_CAPTURED As Boolean = True
    Public Const EB_NO_CURRENT_CLOCK As Boolean = True

#End Region

#End Region

#Region "   EB_ WCC Errors  "

    ''' <summary>
    ''' The WCC board refusals are Boolean True.
    ''' </summary>
    Public Const EB_WCC As Boolean = True ' ;Import from ErrDsp.vxd
    Public Const EB_CMD_REFUSED As Boolean = True 'WAU_EDF_CMD_REFUSED    // ( 01 )
    Public Const EB_START_STREAM_REFUSED As Boolean = True 'WAU_EDF_START_STREAM_REFUSED // ( 02 )
    Public Const EB_SPC_REFUSED As Boolean = True 'WAU_EDF_SPC_REFUSED // ( 0A )
    Public Const EB_CSN_REFUSED As Boolean = True ';define WAU_EDF_CSN_REFUSED // ( 04 )
    Public Const EB_CSE_REFUSED As Boolean = True ';define WAU_EDF_CSE_REFUSED // ( 04 )

#End Region

#Region " EB_ WSP Warning Errors "
    Public Const WB_WSP As Boolean = True
    Public Const WB_BAD_EFFECT_PARAMETER As Boolean = True '(02)
#End Region

#Region "  EB_ WSP Errors "
    ''' <summary>
    ''' The WSP board errors are Boolean True. The names with and without an underscore between the
    ''' word and MESSAGE, further down, are separate constants, each True.
    ''' </summary>
    Public Const EB_WSP As Boolean = True
    Public Const EB_BAD_DSP_MESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_CLOCK_FREQUENCY As Boolean = True
    Public Const EB_BAD_PIPE_MESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_EFFECT_PARAMETER As Boolean = True
    Public Const EB_BAD_STREAM_MESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_AUDIO_MESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_DSP_MESSAGE_PARAMETER As Boolean = True
    Public Const EB_BAD_PIPE_MESSAGE_PARAMETER As Boolean = True
    Public Const EB_BAD_STREAM_MESSAGE_PARAMETER As Boolean = True
    Public Const EB_BAD_AUDIO_MESSAGE_PARAMETER As Boolean = True

#End Region

#Region " EB_ Version Errors "
    Public Const EB_BAD_DSPMESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_PIPEMESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_STREAMMESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_AUDIOMESSAGE_SIZE As Boolean = True
    Public Const EB_BAD_DSPMESSAGE_PARAMETER As Boolean = True
    Public Const EB_BAD_PIPEMESSAGE_PARAMETER As Boolean = True
    Public Const EB_BAD_STREAMMESSAGE_PARAMETER As Boolean = True
    Public Const EB_BAD_AUDIOMESSAGE_PARAMETER As Boolean = True
#End Region

#Region " EB_ Time code / VSync Errors "
    ''' <summary>
    ''' The time code and VSync errors are Boolean True.
    ''' </summary>
    Public Const EB_CANNOT_READ_TIME_CODE As Boolean = True
    Public Const EB_CANNOT_READ_VSYNC As Boolean = True
    Public Const EB_CANNOT_WRITE_VSYNC As Boolean = True
#End Region

#End Region

#Region " EB_ RT Errors "

    Public Const WB_RT As Boolean = True 'WB_RT
    ' (01) Start oder stop differe annulee car pipe sans file  
    Public Const WB_CANNOT_CANCEL As Boolean = True

    Public Const EB_RT As Boolean = True

#Region " EB_ Stream and Pipe errors "
    ''' <summary>
    ''' The stream and pipe runtime errors are Boolean True.
    ''' </summary>
    Public Const EB_STREAM_UNDERRUN As Boolean = True
    Public Const EB_STREAM_FRAME_CRC_FAILED As Boolean = True
    Public Const EB_STREAM_INVALID_FRAME As Boolean = True
    Public Const EB_STREAM_INCOMPATIBLE_LAYER As Boolean = True
    Public Const EB_STREAM_RBUFFER_READ_ERROR As Boolean = True
    Public Const EB_STREAM_RBUFFER_TOO_SMALL As Boolean = True
    Public Const EB_STREAM_FORMAT_MISUSED As Boolean = True
    Public Const EB_STREAM_RBUFFER_WRITE_ERROR As Boolean = True
    Public Const EB_STREAM_LAYER3_FRAME_ERROR As Boolean = True
    Public Const EB_STREAM_MULTICHANNEL_ERROR As Boolean = True

    Public Const EB_PIPE_UNDERRUN As Boolean = True
    Public Const EB_START_ON_TIME_CODE_FAILED As Boolean = True
    Public Const EB_STREAM_FAILED_CRC As Boolean = True
    Public Const EB_STREAM_INVALID_LAYER As Boolean = True

#End Region

#End Region

#End Region

#Region " EB_ IE Errors "

    '0x8139 to 0x813F
    Public Const EB_IE As Boolean = True 'E_DQM INDETMOD
    ' * * fatal errors which do not reboot (interface hardware failure*
    Public Const EB_GENERIC_FATAL_ERROR As Boolean = True '(01) 
    ''' <summary>
    ''' The fatal interface errors are Boolean True.
    ''' </summary>
    Public Const EB_CSNR_I1_FATAL_ERROR As Boolean = True '(02)
    Public Const EB_CSNR_I2_FATAL_ERROR As Boolean = True 'TBR002 (03) 
    Public Const EB_CSNR_I3_FATAL_ERROR As Boolean = True 'TBR002 (04) 
    Public Const EB_REENTRY_FATAL_ERROR As Boolean = True '(05)
    Public Const EB_CONN_RE_FATAL_ERROR As Boolean = True '(06)

#End Region

#End Region

#Region " EA_ End DSPMS Fatal "

#End Region

#Region "Warning/Error/Fatal Dispatcher (Class 5)"

    ''' <summary>
    ''' The dispatcher warnings are Boolean True.
    ''' </summary>
    Public Const WS_GN As Boolean = True
    '/* DHSRisWCC dll purpose */
    Public Const WS_DISPATCHER As Boolean = True
    Public Const WS_NEW_MODE_ALREADY_DEFINE As Boolean = True
    Public Const WS_ALREADY_INITIALIZED As Boolean = True
    Public Const WS_INVALID_API_MODE_SELECTED_KEEP_OLD As Boolean = True

    Public Const WS_IC As Boolean = True

    Public Const WS_IE As Boolean = True

    Public Const WS_ISO As Boolean = True
    Public Const WS_WSP As Boolean = True
    Public Const WS_RT As Boolean = True
    Public Const WS_RI As Boolean = True
    Public Const WS_WCC As Boolean = True
    Public Const WS_DS As Boolean = True

#Region " Sources Errors "

    ''' <summary>
    ''' The dispatcher source errors are Boolean True.
    ''' </summary>
    Public Const ES_GN As Boolean = True
    Public Const ES_CANNOT_FIND_PIPE_HANDLE As Boolean = True
    Public Const ES_CANNOT_FIND_BOARD_HANDLE As Boolean = True
    Public Const ES_CANNOT_FIND_LIST As Boolean = True
    Public Const ES_CANNOT_FIND_DATA As Boolean = True
    Public Const ES_CANNOT_ADD_ELEMENT_TO_LIST As Boolean = True
    Public Const ES_CANNOT_REMOVE_ELEMENT_FROM_LIST As Boolean = True
    Public Const ES_CANNOT_DISPATCH_FUNCTION As Boolean = True
    Public Const ES_FUNCTION_NOT_IMPLEMENTED As Boolean = True
    Public Const ES_ELEMENT_DOES_NOT_EXIST As Boolean = True
    Public Const ES_ELEMENT_DOES_NOT_EXIST_IN_LIST As Boolean = True
    Public Const ES_ELEMENT_NOT_FOUND_IN_LIST As Boolean = True
    Public Const ES_LIST_DOES_NOT_EXIST As Boolean = True
    Public Const ES_LIST_EMPTY As Boolean = True
    Public Const ES_DATA_DOES_NOT_EXIST As Boolean = True
    Public Const ES_DATA_NOT_FOUND_IN_LIST As Boolean = True

    Public Const ES_FAILED As Boolean = True
    Public Const ES_CANNOT_DETACH_DATA_FROM_LIST As Boolean = True
    Public Const ES_NOT_IMPLEMENTED As Boolean = True
    Public Const ES_BOARD_NOT_FOUND As Boolean = True
    Public Const ES_INVALID_MODE As Boolean = True
    Public Const ES_ALREADY_INITIALIZED As Boolean = True
    Public Const ES_NOT_INITIALIZED As Boolean = True
    Public Const ES_MAXIMUM_APPLI_REACH As Boolean = True
    Public Const ES_NEED_REGISTRATION As Boolean = True
    Public Const ES_DATA_ALREADY_IN_LIST As Boolean = True
    Public Const ES_NO_API_TO_LOAD As Boolean = True

#End Region

#Region " Errors  "

#Region " ED_ Invalid command Error "
    Public Const ES_IC As Boolean = True

#End Region

#Region " ED_ IE Errors "

    ' ES_IE
    Public Const ES_COMMAND_NOT_AVAILABLE As Boolean = True

#End Region

#Region " ED_ ISO Errors "

    Public Const ES_IE As Boolean = True

#End Region

#Region " ED_ ISO errors "

    Public Const ES_ISO As Boolean = True

    ''' <summary>
    ''' The dispatcher ISO errors are Boolean True.
    ''' </summary>
    Public Const ES_INVALID_PIPE As Boolean = True
    Public Const ES_INVALID_PIPE_OUT As Boolean = True
    Public Const ES_INVALID_PIPE_IN As Boolean = True
    Public Const ES_INVALID_BOARD As Boolean = True
    Public Const ES_INVALID_LIST As Boolean = True
    Public Const ES_INVALID_DATA As Boolean = True
    Public Const ES_INVALID_PARAMETER As Boolean = True
    Public Const ES_INVALID_HANDLE As Boolean = True
    Public Const ES_INVALID_LOGICAL_NUMBER As Boolean = True

#End Region

#Region " ED_ WSP Errors "
    Public Const ES_WSP As Boolean = True
#End Region

#Region " ED_ RT Errors "
    Public Const ES_RT As Boolean = True

#End Region

#Region " ED_ RI Errors "
    'ES_RI
    Public Const ES_RI As Boolean = True

    ''' <summary>
    ''' The dispatcher allocation errors are Boolean True.
    ''' </summary>
    Public Const ES_ALLOCATE_PIPE_HANDLE As Boolean = True ' in DctListAddPipe call from WCC
    Public Const ES_ALLOCATE_BOARD_HANDLE As Boolean = True
    Public Const ES_ALLOCATE_LIST As Boolean = True
    Public Const ES_ALLOCATE_ELEMENT As Boolean = True
    Public Const ES_ALLOCATE_MEMORY As Boolean = True
    Public Const ES_CANNOT_FREE_PIPE_HANDLE As Boolean = True
    Public Const ES_CANNOT_FREE_BOARD_HANDLE As Boolean = True
    Public Const ES_CANNOT_FREE_LIST As Boolean = True
    Public Const ES_CANNOT_FREE_ELEMENT As Boolean = True
    Public Const ES_CANNOT_FREE_BIG_BLOC As Boolean = True
    Public Const ES_LIST_OF_LIST_NOT_VALID As Boolean = True
    Public Const ES_INVALID_POINTER As Boolean = True
    Public Const ES_NO_MORE_ROOM_AVAILABLE As Boolean = True

#End Region

#Region " ED_ WCC Errors "

    Public Const ES_WCC As Boolean = True

#End Region

#Region " ED_ DS Errors "

    Public Const ES_DS As Boolean = True

#End Region

#End Region

#End Region

#Region " Warning/Error/Fatal COVERS (Class 6) "

    ''' <summary>
    ''' WC_GN and EC_GN are Boolean True like the groups above.
    ''' </summary>
    Public Const WC_GN As Boolean = True
    Public Const EC_GN As Boolean = True

#End Region

#End Region

#Region " Informations sur les versions "

    ''' <summary>
    ''' A version is compared field by field, major first and release second. With a minimum of 5
    ''' and &amp;H32 (50), a reading of 5 and 49 is below it, 5 and 50 meets it, and 6 and 0 exceeds
    ''' it whatever the release.
    ''' </summary>
    Public Const MIN_VERSION As Short = &H5
    Public Const MIN_RELEASE As Short = &H32

    Public Const OFFICIAL_VERSION As Short = &H0
    Public Const BETA_VERSION As Short = &H1
    Public Const ALPHA_VERSION As Short = &H2

    ''' <summary>
    ''' The audio minimum has four fields, &amp;H4, &amp;H2B (43), &amp;H3 and &amp;H1. They are
    ''' compared in the order version, release, patch and build, and a later field only matters when
    ''' all earlier ones are equal.
    ''' </summary>
    Public Const MIN_PCXAUDIO_VERSION As Short = &H4
    Public Const MIN_PCXAUDIO_RELEASE As Short = &H2B

    Public Const MIN_PCXAUDIO_PATCH As Short = &H3
    Public Const MIN_PCXAUDIO_BUILD As Short = &H1

    ''' <summary>
    ''' The synchro minimum is also four fields, 1, 5, 0 and 3, compared in the same order as the
    ''' audio minimum.
    ''' </summary>
    Public Const MIN_PCXSYNCHRO_VERSION As Short = &H1
    Public Const MIN_PCXSYNCHRO_RELEASE As Short = &H5
    Public Const MIN_PCXSYNCHRO_PATCH As Short = &H0
    Public Const MIN_PCXSYNCHRO_BUILD As Short = &H3

#End Region

#Region " Informations sur les routings "

    ''' <summary>
    ''' Each _NEWAPI limit is four times its older counterpart: 16 boards become 64, and 32 input or
    ''' output pipes become 128. Arrays sized by one set hold four times fewer entries than the
    ''' other.
    ''' </summary>
    Public Const MAX_BOARD As Short = 16
    Public Const MAX_BOARD_NEWAPI As Short = 64

    ''' <summary>
    ''' MAX_PCX_HANDLE is 32, the same number as MAX_INPIPE and MAX_OUTPIPE, but it is a separate
    ''' literal.
    ''' </summary>
    Public Const MAX_PCX_HANDLE As Short = 32
    Public Const MAX_INPIPE As Short = 32
    Public Const MAX_INPIPE_NEWAPI As Short = 128
    Public Const MAX_OUTPIPE As Short = 32
    Public Const MAX_OUTPIPE_NEWAPI As Short = 128

    ''' <summary>
    ''' MAX_STREAM_PIPE is 24, which matches the 24 low bits set in MAX_ALLOWED_STREAM_MASK below.
    ''' </summary>
    Public Const MAX_AUDIO_PIPE As Short = 10
    Public Const MAX_STREAM_PIPE As Short = 24

    ''' <summary>
    ''' &amp;HFFFFFF has bits 0 to 23 set, one per stream. Stream n is bit n - 1, so stream 10 is
    ''' &amp;H200. A stream mask And Not MAX_ALLOWED_STREAM_MASK is non-zero exactly when it names a
    ''' stream above 24.
    ''' </summary>
    Public Const MAX_ALLOWED_STREAM_MASK As Integer = &HFFFFFF

    ''' <summary>
    ''' MAX_PCXTOOLS_USERS is 8 and MAX_FREQUENCY is 13, two independent Short limits.
    ''' </summary>
    Public Const MAX_PCXTOOLS_USERS As Short = 8
    Public Const MAX_FREQUENCY As Short = 13 'FYI

#Region " Possible values for wFreqChangeDirection "

    ''' <summary>
    ''' The two directions are codes 0 and 1, not bits.
    ''' </summary>
    Public Const FREQ_CHANGE_SRC As Short = 0 'TBr028 'Set mode
    Public Const FREQ_CHANGE_DST As Short = 1 'TBr028 'Play mode

#End Region

#End Region

#Region " Informations possibles sur les services OEM INSTALL "

    ''' <summary>
    ''' The tools options are single bits from &amp;H1 to &amp;H100 and can be ORed together, for
    ''' example &amp;H1 Or &amp;H40 gives &amp;H41. TOOL_ENABLE_CACHE is also &amp;H1, the same bit
    ''' as TOOL_USE_MEMORY_FILEINFO, so the two belong to different option words.
    ''' </summary>
    Public Const TOOL_USE_MEMORY_FILEINFO As Integer = &H1
    Public Const TOOL_FORCE_READWRITE_FLUSH As Integer = &H2
    Public Const TOOL_PLAYFILEREC_DISABLED_DELAY As Integer = &H4
    Public Const TOOL_NORMALIZE_FMT_WITHOUT_SUFFIX As Integer = &H8
    Public Const TOOL_NORMALIZE_IGNORE_SUFFIX As Integer = &H10
    Public Const TOOL_DISABLE_FILENAME_CHECKING As Integer = &H20
    Public Const TOOL_QUICK_CHECK_MPEG_VBR As Integer = &H40
    Public Const TOOL_ENABLE_BEAT_POSITIONING As Integer = &H80
    Public Const TOOL_DISABLE_PATCH_LEVELS As Integer = &H100

    Public Const TOOL_ENABLE_CACHE As Integer = &H1

#End Region

#Region " Informations generales "

    ''' <summary>
    ''' CHANNEL_OUT (0) and CHANNEL_IN (1) use the same numbers as PIPE_OUT and PIPE_IN.
    ''' </summary>
    Public Const CHANNEL_OUT As Short = 0
    Public Const CHANNEL_IN As Short = 1

    ''' <summary>
    ''' &amp;HFFFFFFFF typed as Integer is -1, all 32 bits set.
    ''' </summary>
    Public Const TOOL_BPM_INFO_GET_SIZE As Integer = &HFFFFFFFF      'DCx_TOOL_BPM_INFO_GET_SIZE 0xFFFFFFFF

    'SBA220 const
    Public Const VPCX_CHANNEL_OFFSET As Integer = &H8000
    ''' <summary>
    ''' The allocation selectors sit in the high bits of a 16-bit channel word. AUTOMATIC_ALLOCATION
    ''' and AUTOMATIC_ALLOCATION_PCX_ONLY are both 0. VPCX_ONLY, PC_OFFLINE and VPCX_CHANNEL_OFFSET
    ''' all share &amp;H8000, and PCX_OR_VPCX is &amp;H8F00. As Integers these are 32768 and 36608.
    ''' A Short channel parameter holds those same bit patterns only as -32768 and -28928.
    ''' </summary>
    Public Const AUTOMATIC_ALLOCATION_PCX_ONLY As Short = 0
    Public Const AUTOMATIC_ALLOCATION As Short = 0
    Public Const AUTOMATIC_ALLOCATION_VPCX_ONLY As Integer = &H8000
    Public Const PC_OFFLINE As Integer = &H8000
    Public Const AUTOMATIC_ALLOCATION_PCX_OR_VPCX As Integer = &H8F00
    ''' <summary>
    ''' &amp;HFFFF as an Integer is 65535, and as a 16-bit pattern it is the Short -1. The Integer
    ''' constant and the Short value -1 therefore have the same low 16 bits but are not equal as
    ''' numbers.
    ''' </summary>
    Public Const INVALID_CHANNEL_NUMBER As Integer = &HFFFF

#Region " Definition des constantes d'allocation d'un pipe "

    ''' <summary>
    ''' Recovery is the default and has the value 0, so a word with no bits set asks for it.
    ''' OFFLINE, DONT_USE_TIMECODE and MODE_DATA are bits 0 to 2 and combine, for example OFFLINE Or
    ''' MODE_DATA gives 5.
    ''' </summary>
    Public Const ALLOC_PIPE_UNDERRUN_RECOVERY As Integer = &H0
    Public Const ALLOC_PIPE_OFFLINE As Integer = &H1
    Public Const ALLOC_PIPE_DONT_USE_TIMECODE As Integer = &H2
    Public Const ALLOC_PIPE_MODE_DATA As Integer = &H4

#Region " ALLOCATE PIPE_UNDERRUN_RECOVERY_OPTION "
    ''' <summary>
    ''' The two recovery options are separate bits, &amp;H8 and &amp;H10, above the three flags
    ''' before them. ALLOC_PIPE_OFFLINE Or ALLOC_PIPE_NO_UNDERRUN_RECOVERY gives 9.
    ''' </summary>
    Public Const ALLOC_PIPE_NO_UNDERRUN_RECOVERY As Integer = &H8
    Public Const ALLOC_PIPE_UNDERRUN_RECOVERY_MUTED As Integer = &H10
#End Region

#End Region

#Region " Definition des constantes de demande de buffer "

    ''' <summary>
    ''' The buffer size requests are codes 0 and 1, standard or minimum.
    ''' </summary>
    Public Const REQ_BUF_TIME_SIZE_STD As Short = 0
    Public Const REQ_BUF_TIME_SIZE_MINIMUM As Short = 1

#End Region

#Region " Definition des constantes pour la TOOLSetEffect "

    ''' <summary>
    ''' The effect kinds are sequential codes 0 to 6 with none first. Only one effect kind is
    ''' selected per value.
    ''' </summary>
    Public Const TOOL_EFFECT_NONE As Short = 0
    Public Const TOOL_EFFECT_FREQUENCY_CHANGE As Short = 1
    Public Const TOOL_EFFECT_TIME_STRETCHING As Short = 2
    Public Const TOOL_EFFECT_PITCH_SHIFTING As Short = 3
    Public Const TOOL_EFFECT_SCRUB As Short = 4
    Public Const TOOL_EFFECT_RESERVED1 As Short = 5
    Public Const TOOL_EFFECT_RESERVED2 As Short = 6

#End Region

#End Region

#Region " NCX "

#Region " Informations specifiques a la serie NCX "

    ''' <summary>
    ''' BOARD_PCX3, BOARD_PCX5 and BOARD_PCX7 take 250 to 252. The first two coincide with
    ''' MIXART_FIRST (250) and LXES_FIRST (251), so these numbers cannot tell the NCX names from
    ''' those families by value.
    ''' </summary>
    Public Const BOARD_PCX3 As Short = 250
    Public Const BOARD_PCX5 As Short = 251
    Public Const BOARD_PCX7 As Short = 252

    ''' <summary>
    ''' The NCX detection service is the single bit &amp;H1, the kind of value carried by the
    ''' Integer PmdwServiceMask of TOOLNCXSubscribeToService.
    ''' </summary>
    Public Const TOOL_SERVICE_NCX_DETECT_BOARDS As Integer = &H1

    ''' <summary>
    ''' STREAM_FMT_ALL is Boolean True. Converted to an Integer it is -1, with every bit set, so
    ''' ORing it into a format mask sets every STREAM_FMT_ bit.
    ''' </summary>
    Public Const STREAM_FMT_ALL As Boolean = True

#End Region

#End Region

#Region " Informations generales "
#Region " Mono/Stereo "

    ''' <summary>
    ''' MONO and STEREO are channel counts, 1 and 2, and equal CHANNELS_MONO and CHANNELS_STEREO
    ''' further down.
    ''' </summary>
    Public Const MONO As Short = 1
    Public Const STEREO As Short = 2

#End Region

#Region " Audio type "

#Region " Current Source "


#End Region

#Region " Source - 05/07/2010 "


#End Region

#Region " Source "

    ''' <summary>
    ''' The type codes run 0 to 7. ANALOG_TYPE, DIGITAL_TYPE and NO_DEFINED_TYPE come first, and the
    ''' clock and input kinds continue from 3.
    ''' </summary>
    Public Const ANALOG_TYPE As Short = 0
    Public Const DIGITAL_TYPE As Short = 1
    Public Const NO_DEFINED_TYPE As Short = 2

    Public Const WORD_CLOCK_TYPE As Short = &H3
    Public Const COBRANET_CLOCK_TYPE As Short = &H4
    Public Const ANALOG_MIC_IN_TYPE As Short = &H5
    Public Const ANALOG_CD_IN_TYPE As Short = &H6

    Public Const ETHERSOUND_CLOCK_TYPE As Short = &H7
#End Region

#End Region

#Region " Source "

    ''' <summary>
    ''' SOURCE_FIRST and SOURCE_LAST alias LINE (0) and COBRANET (3). A loop For s = SOURCE_FIRST To
    ''' SOURCE_LAST therefore visits the four sources in order, and adding a source means moving
    ''' SOURCE_LAST.
    ''' </summary>
    Public Const SOURCE_LINE As Short = 0
    Public Const SOURCE_MIC As Short = 1
    Public Const SOURCE_CD As Short = 2
    Public Const SOURCE_COBRANET As Short = 3
    Public Const SOURCE_FIRST As Short = SOURCE_LINE
    Public Const SOURCE_LAST As Short = SOURCE_COBRANET

    Public Const SOURCE_NO_PROPERTIES As Short = 0

    ''' <summary>
    ''' SOURCE_ACTIVATE_MIC48V (1) is the only property bit besides SOURCE_NO_PROPERTIES (0).
    ''' </summary>
    Public Const SOURCE_ACTIVATE_MIC48V As Short = 1
    ''' <summary>
    ''' The IO ownership states are codes 0 to 2, with free as the default value of 0.
    ''' </summary>
    Public Const IO_FREE As Short = 0
    Public Const IO_PRIVATE As Short = 1
    Public Const IO_PUBLIC As Short = 2

    ''' <summary>
    ''' The clock codes are sequential, 1 to 9, and not bits. CLOCK_FREQ_UNKNOWN and CLOCK_DIGITAL
    ''' share 0. This numbering differs from the CLOCK_TYPE_ codes further down, where a word clock
    ''' is 4 rather than 6, so values from one group are not valid in the other.
    ''' </summary>
    Public Const CLOCK_FREQ_UNKNOWN As Short = 0
    Public Const CLOCK_DIGITAL As Short = 0
    Public Const CLOCK_FIRST As Short = 1
    Public Const CLOCK_LAST As Short = 2
    Public Const CLOCK_LAST_SAFE As Short = 3
    Public Const CLOCK_NO As Short = 4
    Public Const CLOCK_DIGITAL_SYNCHRO As Short = 5
    Public Const CLOCK_WORD_CLOCK As Short = 6
    Public Const CLOCK_COBRANET_CLOCK As Short = 7
    Public Const CLOCK_ETHERSOUND_CLOCK As Short = 8
    Public Const CLOCK_INTERNAL_CLOCK As Short = 9

#End Region

#Region " Levels "

#Region " Constants "

    ''' <summary>
    ''' Both sentinels lie far below LEVEL_NEGATIVE_INFINITY (-110), so no real level in the
    ''' -110..18 range can collide with -1999 or -1998.
    ''' </summary>
    Public Const LEVEL_NO_CHANGE As Short = -1999

    Public Const LEVEL_NORMALIZE As Short = -1998

#End Region

#Region " Side "

    ''' <summary>
    ''' The sides are codes 0 and 1.
    ''' </summary>
    Public Const SIDE_LEFT As Short = 0
    Public Const SIDE_RIGHT As Short = 1

#End Region

#End Region

#Region " Etat du pipe "

    ''' <summary>
    ''' The pipe states run 0 to 5. UNDERRUN (4) and PAUSED (5) take the same numbers as
    ''' STREAM_UNDERRUN and STREAM_PAUSED below, while codes 1 to 3 mean different things in the two
    ''' lists.
    ''' </summary>
    Public Const PIPE_NOT_ALLOCATED As Short = 0
    Public Const PIPE_STOPPED As Short = 1
    Public Const PIPE_STARTED As Short = 2
    Public Const PIPE_BUSY As Short = 3
    Public Const PIPE_UNDERRUN As Short = 4
    Public Const PIPE_PAUSED As Short = 5

#End Region

#Region " Etats possibles d'un stream "

    ' Valeur possible pour le STREAM_MASK
    Public Const STREAM_1 As Integer = &H1
    ''' <summary>
    ''' STREAM_1 through STREAM_8 are bits 0 to 7, and streams 9 to 24 have no name. Stream n is 1
    ''' &lt;&lt; (n - 1), so STREAM_1 Or STREAM_3 is &amp;H5 and stream 12 is &amp;H800.
    ''' </summary>
    Public Const STREAM_2 As Integer = &H2
    Public Const STREAM_3 As Integer = &H4
    Public Const STREAM_4 As Integer = &H8
    Public Const STREAM_5 As Integer = &H10
    Public Const STREAM_6 As Integer = &H20
    Public Const STREAM_7 As Integer = &H40
    Public Const STREAM_8 As Integer = &H80

    'Possibles etats d'un Stream dans un pipe
    Public Const STREAM_NOT_AVAILABLE As Short = 0
    ''' <summary>
    ''' The stream states run 0 to 6, with STREAM_NOT_AVAILABLE first, so a zeroed status reads as
    ''' not available.
    ''' </summary>
    Public Const STREAM_FREE As Short = 1
    Public Const STREAM_INITIALIZED As Short = 2
    Public Const STREAM_BUSY As Short = 3
    Public Const STREAM_UNDERRUN As Short = 4
    Public Const STREAM_PAUSED As Short = 5
    Public Const STREAM_SCANNING As Short = 6

#End Region

#Region " Stream Allocate "
    '---------------------------------------------------------
    'Permet a l'allocation du stream d'en prendre le maximum
    'de celui disponible, ou de prendre juste la difference
    'entre ce qu'il manque et ajoute a ce qu'il y a deja
    'avec le RI 21
    '---------------------------------------------------------
    Public Const STREAM_ALLOCATE_ALL As Short = 0
    ''' <summary>
    ''' STREAM_ALLOCATE_ALL (0) is the default, and STREAM_ALLOCATE_AMAP (1) is the alternative.
    ''' These two values are the kind passed as PmwStreamsAllocMode of TOOLAllocatePipeEx2.
    ''' </summary>
    Public Const STREAM_ALLOCATE_AMAP As Short = 1
#End Region

#Region "  Reference Points "
    '---------------------------------------------------------
    'Possible pour le point de reference
    '---------------------------------------------------------
    Public Const ASAP As Short = 0
    ''' <summary>
    ''' The reference points are sequential codes 0 to 6, with ASAP first, so a start condition left
    ''' at 0 starts as soon as possible.
    ''' </summary>
    Public Const ONSTART As Short = 1
    Public Const ASAEOF As Short = 2
    Public Const STREAMBEGINREF As Short = 3
    Public Const STREAMENDREF As Short = 4
    Public Const PIPEREF As Short = 5
    Public Const AFTER_CURRENT As Short = 6
#End Region

#Region "  Hostcoder "

    ''' <summary>
    ''' &amp;H7000 contains every bit of &amp;H6000, so an And test cannot tell USE_HOSTNP_FIRST
    ''' from USE_HOSTNP_LAST. The three names act as distinct values of the top four bits of a
    ''' 16-bit word. USE_HOSTNP_MASK is Boolean True, which converts to -1 with all bits set.
    ''' </summary>
    Public Const USE_HOSTNP_ONLY As Integer = &H8000
    Public Const USE_HOSTNP_FIRST As Integer = &H7000
    Public Const USE_HOSTNP_LAST As Integer = &H6000
    Public Const USE_HOSTNP_MASK As Boolean = True
#End Region

#Region "  Time Constants "

    ''' <summary>
    ''' TIME_UNIT is 10, a Short distinct from the unit selectors MS_UNIT to FRAME_UNIT (0 to 3).
    ''' </summary>
    Public Const TIME_UNIT As Short = 10

    '---------------------------------------------------------
    ' Force l'execution a l'infinie du pipe
    '---------------------------------------------------------
    Public Const INFINITE_LOOP As Short = -1

    '---------------------------------------------------------
    ' Valeur speciale pour lRecordDuration
    '---------------------------------------------------------
    ' Enregistre jusqu'a ce que l'application s'arrete
    Public Const NO_LOOP As Short = 0
    ''' <summary>
    ''' NO_LOOP, PLAY_ALL_FILE and RECORD_UNTIL_STOP all equal 0, so in a loop, end or duration
    ''' field, zero carries the special meaning. INFINITE_LOOP (-1) fits the Short PmiLoopFlag of
    ''' TOOLPlayFile.
    ''' </summary>
    Public Const PLAY_ALL_FILE As Short = 0
    Public Const RECORD_UNTIL_STOP As Short = 0

#Region " TOOLRecordFile Possibles modes "
    '---------------------------------------------------------
    'Possible modes for a record operation
    '---------------------------------------------------------
    Public Const RECORD_MODE_SAFE As Short = 0
    ''' <summary>
    ''' The record modes are sequential codes 0 to 4, with safe first, which is also the Short
    ''' default.
    ''' </summary>
    Public Const RECORD_MODE_ERASE As Short = 1
    Public Const RECORD_MODE_APPEND As Short = 2
    Public Const RECORD_MODE_REPLACE_SAFE As Short = 3
    Public Const RECORD_MODE_REPLACE_CUT As Short = 4
#End Region

#End Region

#Region " Constante des courbes "
    '---------------------------------------------------------
    'Pour le pipe
    '---------------------------------------------------------
    Public Const CURVE_LINEAR As Short = 0
    ''' <summary>
    ''' Both curve codes, 0 and 1, lie below CURVE_LAST (2). A curve value is in range when it is
    ''' below CURVE_LAST.
    ''' </summary>
    Public Const CURVE_COS2 As Short = 1
    Public Const CURVE_LAST As Integer = 2
#End Region

#Region " Constantes BWF "

    ''' <summary>
    ''' The BWF field limits are 64, 192, 32 and 32. By name they pair with the Description,
    ''' Details, Originator and OriginatorReference string arguments of TOOLFileBWFInfo,
    ''' TOOLStreamSetRecordBWF and TOOLOfflineSetRecordBWF.
    ''' </summary>
    Public Const BWF_DESCRIPTION_SIZE As Short = 64
    Public Const BWF_DETAILS_SIZE As Short = 192
    Public Const BWF_ORIGINATOR_SIZE As Short = 32
    Public Const BWF_ORIGINATOR_REF_SIZE As Short = 32

#End Region
#End Region

#Region " Informations sur les fichiers "

#Region " Type de Fichier "
    ''' <summary>
    ''' The stereo modes are sequential codes 0 to 6, with the four joint modes at 3 to 6.
    ''' </summary>
    Public Const STEREO_NORMAL As Short = 0
    Public Const STEREO_DUAL_CHANNEL As Short = 1
    Public Const STEREO_JOINT As Short = 2
    Public Const STEREO_JOINT_MODE_1 As Short = 3
    Public Const STEREO_JOINT_MODE_2 As Short = 4
    Public Const STEREO_JOINT_MODE_3 As Short = 5
    Public Const STEREO_JOINT_MODE_4 As Short = 6
#End Region

#Region " Fichier Desire lors d'une conversion "

    ''' <summary>
    ''' The target formats mix small codes with bit-depth values. MPEG is 1 and GSM is 2, the RCX
    ''' formats fill 3 to 6, and PCM starts at 8.
    ''' </summary>
    Public Const MPEG_FMT As Short = &H1
    Public Const GSM_FMT As Short = &H2

    ''' <summary>
    ''' Each PCM value equals its bit depth: &amp;H8 is 8, &amp;H10 is 16, &amp;H18 is 24 and
    ''' &amp;H20 is 32, the same numbers as LINEAR_8 to LINEAR_32. PCM_IEEE_FLOAT_FMT is &amp;H21,
    ''' which is 33, one above the 32-bit code.
    ''' </summary>
    Public Const PCM_8BITS_FMT As Short = &H8
    Public Const PCM_16BITS_FMT As Short = &H10
    Public Const PCM_24BITS_FMT As Short = &H18
    Public Const PCM_32BITS_FMT As Short = &H20 '/*   RGI1 20*/
    'Idem PCM_32BITS except in memory where samples are stored in float format (IEEE_FLOAT)
    '---------------------------------------------------------
    Public Const PCM_IEEE_FLOAT_FMT As Short = &H21

    ''' <summary>
    ''' The RCX codes 3 to 6 sit in the gap between GSM_FMT (2) and PCM_8BITS_FMT (8), so no value
    ''' in the group collides with another.
    ''' </summary>
    Public Const RCX_A_LAW_FMT As Short = &H3
    Public Const RCX_U_LAW_FMT As Short = &H4
    Public Const RCX_G722_FMT As Short = &H5

    Public Const RCX_EDL_FMT As Short = &H6

#End Region

#Region " Layer d'un fichier Mpeg "
    ''' <summary>
    ''' The layers are 1 to 3. LAYER_322 is &amp;H142, which is 322 in decimal.
    ''' </summary>
    Public Const LAYER_1 As Short = 1
    Public Const LAYER_2 As Short = 2
    Public Const LAYER_3 As Short = 3
    Public Const LAYER_322 As Short = &H142  ' Used only in DctFileInfoBase parameters
#End Region

#Region " Informations sur les autres fichiers "

    ''' <summary>
    ''' LIN_INTEL is 1, little-endian, and LIN_MOTOROLA is 2, big-endian. LINEAR_BIG_ENDIAN (1) and
    ''' LINEAR_LITTLE_ENDIAN (2) further down number the same two byte orders the other way round,
    ''' so the two groups cannot be interchanged.
    ''' </summary>
    Public Const LIN_INTEL As Short = 1
    Public Const LIN_MOTOROLA As Short = 2

    ''' <summary>
    ''' The GSM byte orders are &amp;H11 to &amp;H13, and the header flag is the separate bit
    ''' &amp;H20. LSB_FIRST with a header is &amp;H11 Or &amp;H20, which gives &amp;H31.
    ''' </summary>
    Public Const GSM_ENDIAN_LSB_FIRST As Integer = &H11
    Public Const GSM_ENDIAN_MSB_FIRST As Integer = &H12
    Public Const GSM_ENDIAN_MSFT As Integer = &H13
    Public Const GSM_ENDIAN_WITH_HEADER As Integer = &H20

#End Region

#Region " FileType "
    ''' <summary>
    ''' The file types are sequential codes 0 to 8, with raw first, which is also the Short default.
    ''' </summary>
    Public Const RAW_TYPE As Short = 0
    Public Const WAV_TYPE As Short = 1
    'Ajout Rcx
    Public Const MUSIFILE_TYPE As Short = 2 'Musifile => RCX400
    '
    Public Const ID3_V1_TYPE As Short = 3
    Public Const ID3_V1_LYRICS3_V1_TYPE As Short = 4
    Public Const ID3_V1_LYRICS3_V2_TYPE As Short = 5
    Public Const ID3_V2_TYPE As Short = 6
    Public Const WAV_EXTENSIBLE_TYPE As Short = 7
    Public Const AIFF_TYPE As Short = 8

    ''' <summary>
    ''' The ancillary data choices are codes 0 and 1, and the padding choices just below are also 0
    ''' and 1.
    ''' </summary>
    Public Const NO_ANCILLARY_DATA As Short = 0
    Public Const ENERGY_DATA As Short = 1

#Region " PADDING Bit "
    Public Const NO_PADDING_BIT As Short = 0
    Public Const WITH_PADDING_BIT As Short = 1
#End Region

#End Region

#End Region

#Region " Constantes sur les enregistrements d'energies "

    ''' <summary>
    ''' NRJ_DEFAULT_RESOLUTION (-1) requests the default resolution, distinct from any positive
    ''' resolution. The energy formats are sequential codes 0 to 4.
    ''' </summary>
    Public Const DIGITAL_FREQUENCY As Short = 0
    Public Const NRJ_DEFAULT_RESOLUTION As Integer = -1
    Public Const NRJ_RAW_8BITS As Short = 0
    Public Const NRJ_RAW_16BITS As Short = 1
    Public Const NRJ_RAW_24BITS As Short = 2
    Public Const NRJ_DB_XTRACK As Short = 3
    Public Const NRJ_RAW_16BITS_MAX_SCALE As Short = 4

#End Region

#Region " TOOLFileInfoEx Definitions "
    ''' <summary>
    ''' CHECK_VBR (1) and FILEINFO_GETDATASIZE (2) go into the PmdwOptions word of TOOLFileInfoEx,
    ''' and both together give 3. IS_VBR reuses bit 1, but it is read from the separate
    ''' PmpdwExtraInfos output.
    ''' </summary>
    Public Const CHECK_VBR As Integer = &H1
    Public Const FILEINFO_GETDATASIZE As Integer = &H2

    'TOOLFileInfoEx Output Flags values
    Public Const IS_VBR As Integer = &H1
#End Region

#Region " Constants for getting BPM Info "
    ''' <summary>
    ''' IBPM_DATA (2) and BPM_DATA (4) are separate bits, so both together give 6.
    ''' </summary>
    Public Const IBPM_DATA As Integer = &H2
    Public Const BPM_DATA As Integer = &H4
#End Region

#Region " Constante pour le mode Scrub "

    ''' <summary>
    ''' MAX_SPEED is 700.
    ''' </summary>
    Public Const MAX_SPEED As Short = 700

#End Region

#Region " Constantes pour TOOLSyncOnBPM "
    ''' <summary>
    ''' Each sentinel is negative and a whole number, so converting it to the Single
    ''' PmfFinalStretchFactor of TOOLSyncOnBPM keeps it exact: -1, -2 and -3 stay distinct.
    ''' </summary>
    Public Const SYNC_NO_CHANGE As Double = -1.0         'DX_MIN_DOUBLE
    Public Const SYNC_ON_REF As Double = -2.0         'DCx_MIN_DOUBLE
    Public Const SYNC_ON_REF_SCRUB As Double = -3.0
#End Region

#Region " Informations sur les noise Solo "
    ''' <summary>
    ''' The noise levels are codes 0 to 2.
    ''' </summary>
    Public Const NOISE_LOW As Short = &H0
    Public Const NOISE_MEDIUM As Short = &H1
    Public Const NOISE_HI As Short = &H2
#End Region

#Region " Informations sur les microphones "

#Region " Possible Masks "

    ''' <summary>
    ''' The first TOOL_ presence masks equal the AUDIO_ ones bit for bit: analog &amp;H1, digital
    ''' &amp;H2, data &amp;H4, micro &amp;H8, level &amp;H10, CD &amp;H20, CobraNet &amp;H40 and
    ''' more-features &amp;H80.
    ''' </summary>
    Public Const TOOL_ANALOG_PRESENT_MASK As Integer = &H1
    Public Const TOOL_LEVEL_PRESENT_MASK As Integer = &H10
    Public Const TOOL_COBRANET_PRESENT_MASK As Integer = &H40
    Public Const TOOL_MORE_FEATURES_MASK As Integer = &H80 'TBV040

    Public Const TOOL_DIGITAL_PRESENT_MASK As Integer = &H2
    Public Const TOOL_DIGITAL_SYNCHRO_PRESENT_MASK As Integer = &H2
    Public Const TOOL_DIGITAL_DATA_PRESENT_MASK As Integer = &H4

    Public Const TOOL_ANALOG_MICRO_PRESENT_MASK As Integer = &H8

    Public Const TOOL_CD_ANALOG_INPUT_PRESENT_MASK As Integer = &H20

    ' Available potentiometer
#End Region

#Region " Microphones specifications "
    ''' <summary>
    ''' These level-present flags are the AUDIO_ level flags shifted eight bits left. Line-in goes
    ''' from &amp;H1 to &amp;H100, micro-in from &amp;H2 to &amp;H200 and CD-in from &amp;H4 to
    ''' &amp;H400. A 32-bit equipment mask such as the one TOOLGetInputInfosEx returns can therefore
    ''' hold them beside the presence bits.
    ''' </summary>
    Public Const TOOL_LINE_IN_LEVEL_PRESENT_MASK As Integer = &H100
    Public Const TOOL_MICRO_IN_LEVEL_PRESENT_MASK As Integer = &H200
    Public Const TOOL_CD_IN_LEVEL_PRESENT_MASK As Integer = &H400
#End Region

#Region " Microphones parameters "
    ''' <summary>
    ''' The shift continues here, with phantom power at &amp;H800 and compressor at &amp;H1000.
    ''' TOOL_MIC_IN_48V (1) is a parameter value, not a mask bit.
    ''' </summary>
    Public Const TOOL_MIC_IN_48V_PRESENT_MASK As Integer = &H800           'VrAddCardExtraInfos
    Public Const TOOL_MIC_IN_COMPRESSOR_PRESENT_MASK As Integer = &H1000
    Public Const TOOL_MIC_IN_48V As Integer = &H1
#End Region

#End Region

#Region " Notification Events Type sent by PcxTools "
    ''' <summary>
    ''' The notification types run 0 to 32 with 5 skipped, and TELL_LAST is 33, one above the
    ''' highest. An array dimensioned (TELL_LAST - 1) gives one slot per code, including the unused
    ''' index 5.
    ''' </summary>
    Public Const TELL_ERROR_RUNTIME As Short = 0
    Public Const TELL_BEFORE_END_STREAM As Short = 1
    Public Const TELL_BEGIN_FILE As Short = 2
    Public Const TELL_CLOSE_FILE As Short = 3
    Public Const TELL_END_FILE As Short = 4
    Public Const TELL_RELEASE_PIPE As Short = 6
    Public Const TELL_ADD_CARD As Short = 7
    Public Const TELL_REMOVE_CARD As Short = 8
    Public Const TELL_AT_HOUR As Short = 9
    Public Const TELL_STATE_CHANGE As Short = 10
    Public Const TELL_START_ON_THRESHOLD As Short = 11

    'Ajout Rcx
    Public Const TELL_RS232_BEGIN_RECEIPT As Short = 12
    ''' <summary>
    ''' The RS232, GPIO and file notification types continue the same numbering, and a new type
    ''' belongs below TELL_LAST with TELL_LAST raised.
    ''' </summary>
    Public Const TELL_RS232_END_RECEIPT As Short = 13
    Public Const TELL_GPIO As Short = 14
    Public Const TELL_START_STREAM As Short = 15
    Public Const TELL_RCX_IMPORT_FINISHED As Short = 16
    Public Const TELL_OFFLINE_CONVERT_EVENT As Short = 17
    Public Const TELL_RECORD_LEVEL_RISE As Short = 18
    Public Const TELL_RECORD_LEVEL_FALL As Short = 19
    Public Const TELL_AT_HOUR_EX As Short = 20
    Public Const TELL_ADD_FILE As Short = 21
    Public Const TELL_MODIFY_FILE As Short = 22
    Public Const TELL_REMOVE_FILE As Short = 23
    Public Const TELL_RECORD_SET_PAUSE As Short = 24
    Public Const TELL_PLAY_CHECK_LOOP As Short = 25
    Public Const TELL_OPEN_FILE As Short = 26
    Public Const TELL_PLAY_FINISH_LOOP As Short = 27
    Public Const TELL_BPM_CHANGED As Short = 28
    Public Const TELL_BPM_BEAT As Short = 29
    Public Const TELL_PLAY_CHANGE_STRETCH As Short = 30
    Public Const TELL_ERROR_OFFLINE As Short = 31
    Public Const TELL_PLAY_START_FADE As Short = 32

    Public Const TELL_LAST As Short = 33
#End Region

#Region " Retrieve Module versions parameters "

    ''' <summary>
    ''' The module selectors are 0 and 1. VERSION_MIN_PCXAUDIO to VERSION_MIN_DISPATCHER continue at
    ''' 38 to 40.
    ''' </summary>
    Public Const VERSION_MODULE_TOOLS As Short = 0
    Public Const VERSION_MODULE_DRIVER As Short = 1

    Public Const VERSION_MIN_PCXAUDIO As Short = 38
    Public Const VERSION_MIN_PCXSYNCHRO As Short = 39
    Public Const VERSION_MIN_DISPATCHER As Short = 40         'Only V5.12.28 Dispatcher is supported on Windows NT4
#End Region

#Region " Constants RS232 "

#Region " Default parameters "
    'Ajout Rcx
#End Region

#Region " Max available ports "


    ''' <summary>
    ''' The port index is the COM number minus 1, so COM10 is 9. TOOL_RS232_COM_MAX_NUMBER (10) is
    ''' the count, and a valid index is below it.
    ''' </summary>
    Public Const TOOL_RS232_COM2 As Short = 1       'Active serial COM port
    Public Const TOOL_RS232_COM3 As Short = 2
    Public Const TOOL_RS232_COM4 As Short = 3
    Public Const TOOL_RS232_COM5 As Short = 4
    Public Const TOOL_RS232_COM6 As Short = 5
    Public Const TOOL_RS232_COM7 As Short = 6
    Public Const TOOL_RS232_COM8 As Short = 7
    Public Const TOOL_RS232_COM9 As Short = 8
    Public Const TOOL_RS232_COM10 As Short = 9

    '---------------------------------------------------------
    Public Const TOOL_RS232_COM_MAX_NUMBER As Short = 10
#End Region

#Region " Communication parameters "
    ''' <summary>
    ''' These communication limits and codes repeat the RS232_ values: baud 300 to 153600, parity 0
    ''' to 2 and flow control 0 to 2.
    ''' </summary>
    Public Const TOOL_RS232_MIN_BAUD_VALUE As Short = 300
    Public Const TOOL_RS232_MAX_BAUD_VALUE As Integer = 153600

    Public Const TOOL_RS232_PARITY_NONE As Short = 0
    Public Const TOOL_RS232_PARITY_EVEN As Short = 1
    Public Const TOOL_RS232_PARITY_ODD As Short = 2

    Public Const TOOL_RS232_CONTROL_FLOW_NONE As Short = 0
    Public Const TOOL_RS232_CONTROL_FLOW_HARD As Short = 1
    Public Const TOOL_RS232_CONTROL_FLOW_XON_XOFF As Short = 2
#End Region

#End Region

#Region " Parametres generaux GPIO "
    'Ajout Rcx
    Public Const INVALID_CONFIG_HANDLE As Integer = -1

    'IN/OUT GPIO types
    Public Const TOOL_GPIO_INPUT As Short = 1
    ''' <summary>
    ''' The GPIO types are 1 to 4, and TOOL_GPIO_FULLDUPLEX (3) equals INPUT Or OUTPUT.
    ''' INVALID_CONFIG_HANDLE just above is -1, distinct from any handle that TOOLGpioCreateConf
    ''' returns through PmpdwConfHandle and that the other GPIO calls take as PmdwConfHandle.
    ''' </summary>
    Public Const TOOL_GPIO_OUTPUT As Short = 2
    Public Const TOOL_GPIO_FULLDUPLEX As Short = 3
    Public Const TOOL_GPIO_PROGRAMMABLE As Short = 4
#End Region

#Region " Parametres generaux   RCX  "
    ''' <summary>
    ''' The flash card states are codes 0 to 2, absent, present and changed.
    ''' </summary>
    Public Const TOOL_RCX_FLASHCARD_ABSENT As Short = 0
    Public Const TOOL_RCX_FLASHCARD_PRESENT As Short = 1
    Public Const TOOL_RCX_FLASHCARD_CHANGE As Short = 2
#End Region

#Region " Parametres generaux PCX "
    '---------------------------------------------------------
    'Possible constantes pour Equalizer
    '---------------------------------------------------------
    Public Const TOOL_EQUALIZATION_STREAM_LINEAR As Short = &H1
    ''' <summary>
    ''' The equalization types are bits 1 and 2.
    ''' </summary>
    Public Const TOOL_EQUALIZATION_STREAM_MPEG As Short = &H2

    ''' <summary>
    ''' The filter codes run 0 to 3, with high-pass at 1 and low-pass at 3. The EQUALIZER_ codes
    ''' further down reverse this, with low-pass at 1 and high-pass at 3, so a filter value is tied
    ''' to the group it was defined in.
    ''' </summary>
    Public Const TOOL_EQ_NO_FILTER As Short = 0
    Public Const TOOL_EQ_HIGH_PASS As Short = 1
    Public Const TOOL_EQ_BELL As Short = 2
    Public Const TOOL_EQ_LOW_PASS As Short = 3
#End Region

#Region " Parametres generaux TOOLGetFileTypeCapabilities "
    'Generic Pcx capabilities 
    Public Const TOOL_CAN_PLAYBACK As Integer = &H1
    ''' <summary>
    ''' The generic capabilities are single bits, with TOOL_CAN_MANAGE_FILE jumping to &amp;H800.
    ''' </summary>
    Public Const TOOL_CAN_RECORD As Integer = &H2
    Public Const TOOL_CAN_OFFLINE_CONVERT As Integer = &H4
    Public Const TOOL_CAN_TIME_CODE_READ As Integer = &H8
    Public Const TOOL_CAN_MANAGE_FILE As Integer = &H800

    'EffectFlags parameter'
    Public Const TOOL_CAN_TIME_STRETCH As Integer = &H1
    ''' <summary>
    ''' The effect capability bits equal the DSP_CAN_ masks: time stretch 1, pitch 2, frequency 4,
    ''' scrub 8, MPEG equalizer &amp;H10, maximize &amp;H40 and equalize &amp;H80.
    ''' </summary>
    Public Const TOOL_CAN_PITCH_SHIFT As Integer = &H2
    Public Const TOOL_CAN_FREQUENCY_CHANGE As Integer = &H4
    Public Const TOOL_CAN_SCRUB As Integer = &H8
    Public Const TOOL_CAN_EQ_MPEG As Integer = &H10
    Public Const TOOL_CAN_MAXIMIZE As Integer = &H40
    Public Const TOOL_CAN_EQUALIZE As Integer = &H80

    'StreamEffectFlags parameter'
    Public Const TOOL_CAN_STREAM_FREQUENCY_CHANGE As Integer = &H20
    ''' <summary>
    ''' The stream effect bits continue the same layout: stream frequency change is &amp;H20 like
    ''' DSP_CAN_STREAM_FREQUENCY_CONV_MASK, and linear stream EQ is &amp;H100.
    ''' </summary>
    Public Const TOOL_CAN_STREAM_EQ_LINEAR As Integer = &H100
    Public Const TOOL_CAN_STREAM_EQ_MPEG As Integer = &H10  'TBr047 TOOL_CAN_EQ_MPEG = TOOL_CAN_STREAM_EQ_MPEG
#End Region

#Region " Clear Playlist Options "
    ''' <summary>
    ''' The clear modes are 0, 1 and 2. TOOL_CLEAR_ALL is 0, so an unset mode clears everything.
    ''' </summary>
    Public Const TOOL_CLEAR_ALL As Integer = &H0
    Public Const TOOL_CLEAR_KEEP_REF As Integer = &H1
    Public Const TOOL_CLEAR_REMOVE_REF As Integer = &H2
#End Region

#Region "   Tag ID3 "
    ''' <summary>
    ''' ID3_KEEP_ID3V1 is &amp;H6, the NOLYRICS bit &amp;H4 plus &amp;H2, so a test with And for
    ''' &amp;H4 matches both V1 choices. ID3_KEEP_ALL is Boolean True, which converts to -1 with all
    ''' bits set, covering V2 &amp;H1 and V1 &amp;H6.
    ''' </summary>
    Public Const ID3_KEEP_NONE As Integer = &H0
    Public Const ID3_KEEP_ID3V2 As Integer = &H1
    Public Const ID3_KEEP_ID3V1 As Integer = &H6
    Public Const ID3_KEEP_ID3V1_NOLYRICS As Integer = &H4

    Public Const ID3_KEEP_ALL As Boolean = True
#End Region

#Region "   Identification du type du TAG Id3 "
    'Parametre OUT du TOOLFileID3Info
    Public Const ID3_IS_V2_TYPE As Integer = &H10
    ''' <summary>
    ''' The ID3 type flags in the output split into nibbles. V2 kinds are &amp;H10 and &amp;H20 in
    ''' the high nibble, and V1 kinds are &amp;H1 to &amp;H4 in the low one. A file with a V2 tag
    ''' and a plain V1 tag reports &amp;H11 in PmpwID3FileType.
    ''' </summary>
    Public Const ID3_IS_V2_LYRICS_TYPE As Integer = &H20
    'Parametre OUT du TOOLFileID3Info
    Public Const ID3_IS_V1_TYPE As Integer = &H1
    Public Const ID3_IS_V1_LYRICS3_V1_TYPE As Integer = &H2
    Public Const ID3_IS_V1_LYRICS3_V2_TYPE As Integer = &H4

#End Region

#Region " FileParam (DSP32a) "
    ''' <summary>
    ''' TOOL_FILE_PARAM_BEST_CONVENIENT is bit 31, so as an Integer it is -2147483648. The fade-out
    ''' and end-position choices are &amp;H1 and &amp;H2.
    ''' </summary>
    Public Const TOOL_FILE_PARAM_NONE As Integer = &H0
    Public Const TOOL_FILE_PARAM_BEST_CONVENIENT As Integer = &H80000000
    Public Const TOOL_FILE_PARAM_FADEOUT_DURATION As Integer = &H1
    Public Const TOOL_FILE_PARAM_ENDPOS As Integer = &H2

#End Region

#Region " Definition des erreurs Generales "

#Region " Definition des codes des erreurs generales "
    '********************************************************
    '// General error
    '/* 0xa000 to 0xa010 */              '//defined in CptGen.h
    '********************************************************

#Region " EU_G General "
    ''' <summary>
    ''' The EU_ groups below follow the Boolean True form, while each closing _LAST name holds an
    ''' Integer.
    ''' </summary>
    Public Const EU_G As Boolean = True
#End Region

#Region "  EU_G General Dqm "

    ''' <summary>
    ''' The general tools errors are each Boolean True.
    ''' </summary>
    Public Const EU_FUNCTION_NOT_YET_AVAILABLE As Boolean = True   'TOOLSetDriveRef
    Public Const EU_REGISTER_TWICE As Boolean = True
    Public Const EU_CANT_GET_WINDOW_HANDLE As Boolean = True 'Umpregister
    Public Const EU_UNREGISTER_IMPOSSIBLE As Boolean = True '/* no more slot left in DCx structures */(Digit- TOOL-_04/03/04)
    Public Const EU_DSP_ALREADY_USED As Boolean = True
    Public Const EU_CANT_ACCESS_SOUND_FILE As Boolean = True '/* can't be read or wrote(Digit- TOOL-_03/03/04)            */
    Public Const EU_ERROR_GET_FILE_INFO As Boolean = True 'DctFileInfo or DctFileInfoBase failed
    Public Const EU_STOP_STREAM_TIME_OUT As Boolean = True
    Public Const EU_MUTEX_TIMEOUT As Boolean = True  ' Need reboot.
    Public Const EU_DIGITAL_NOT_AVAILABLE As Boolean = True
    Public Const EU_DSP_NOT_DOWNLOADED As Boolean = True  'To call before any traitment
    'Obsolete error
    Public Const EU_PLUGIN_DLL_NOT_FOUND As Boolean = True
    Public Const EU_DRIVER_NOT_INSTALLED As Boolean = True
    Public Const EU_DRIVER_NOT_PRESENT As Boolean = True
    Public Const EU_API_DLL_NOT_FOUND As Boolean = True
    Public Const EU_CANT_LOAD_API_DLL As Boolean = True
    Public Const EU_AUDIO_DLL_NOT_FOUND As Boolean = True
    Public Const EU_CANT_LOAD_AUDIO_DLL As Boolean = True
    Public Const EU_CANT_ACCESS_ENERGY_FILE As Boolean = True
    Public Const EU_TOOLS_DLL_NOT_FOUND As Boolean = True
    Public Const EU_NO_BWF_INFOS_IN_FILE As Boolean = True
    Public Const EU_SYNC_DLL_NOT_FOUND As Boolean = True
    Public Const EU_CANT_LOAD_SYNC_DLL As Boolean = True
    Public Const EU_SYNC_DLL_REFUSE_TO_LOAD As Boolean = True '/* Version lower than required */
    '//And this obsolete error...
    Public Const EU_DRV_VERSION_TOO_OLD As Boolean = True '/* The driver can't attach to VMM32 */
    Public Const EU_FORMAT_NOT_SUPPORTED As Boolean = True
    Public Const EU_ELEMENT_ALREADY_IN_LIST As Boolean = True '(Digit- TOOL-_19/05/04)
    Public Const EU_GUID_FAILURE As Boolean = True
    Public Const EU_UNREGISTER_IS_NEEDED As Boolean = True '/* Need to unregister as a prerequesite condition */
    Public Const EU_HOSTFORMAT_NOT_SUPPORTED As Boolean = True 'TRv001
    Public Const EU_BPM_CHUNK_CORRUPT As Boolean = True
    Public Const EU_CANT_GET_BPM_INFO As Boolean = True
    Public Const EU_IBPM_CHUNK_CORRUPT As Boolean = True 'TBr031
    Public Const EU_OFFLINE_ABORT As Boolean = True
    Public Const EU_CANT_PROCESS_BPM As Boolean = True

    ''' <summary>
    ''' EU_G_LAST is the Integer 36, the numeric value in a group whose other members are Boolean.
    ''' </summary>
    Public Const EU_G_LAST As Integer = 36
#End Region

#Region "  EU_G IC Errors "
    'NOTES : Les commandes DctPcxAudio* renvoient des erreurs classique en IC
    'pour un appel de services avec des erreurs de parametres.
    'ex:  id inconnu hors bornes, handle inexistant
    Public Const EU_IC As Boolean = True    '/* (EU(01)) */       EU_INVALID_CONTEXT
    ''' <summary>
    ''' EU_IC_LAST is the Integer 1.
    ''' </summary>
    Public Const EU_IC_LAST As Integer = 1
#End Region

#Region "  EU_G EU_G ISO Errors "
    ''' <summary>
    ''' The ISO tools errors are Boolean True.
    ''' </summary>
    Public Const EU_ISO As Boolean = True    ';defined in Iso.h'See first free Digit- TOOL_num u_ber In RwDspp.h
    Public Const EU_UNKNOWN_BOARD As Boolean = True 'EU_UNKNOWN_BOARD //(EU(02))
    Public Const EU_INVALID_PIPE As Boolean = True   '/*(EU(09))*/            EU_INVALID_PIPE
    Public Const EU_INVALID_STREAM As Boolean = True 'EU_INVALID_STREAM  //(EU(0A))
    Public Const EU_STREAM_NOT_READY As Boolean = True 'EU_STREAM_NOT_READY //(EU(0B))

    Public Const EU_INVALID_SOUND_FILE As Boolean = True '//(EU(16))
    Public Const EU_CANT_SAVE_RECORD_BUFFER As Boolean = True
    Public Const EU_PCM_HEADER_NOT_SUPPORTED As Boolean = True
    Public Const EU_DSP_CANT_BE_LOCATED As Boolean = True
    Public Const EU_DSP_CANT_DO_IT As Boolean = True
    Public Const EU_INVALID_BUFFER As Boolean = True
    Public Const EU_FREE_FORMAT_NOT_SUPPORTED As Boolean = True
    Public Const EU_UNKNOWN_ANCILLARY_DATA As Boolean = True
    Public Const EU_SOUND_FILE_TOO_SMALL As Boolean = True
    Public Const EU_INVALID_WAVE_HEADER As Boolean = True
    Public Const EU_INVALID_CHANNEL As Boolean = True '(EU(21))  /*c__'est une erreur de la tools*/              
    Public Const EU_INVALID_HANDLE As Boolean = True '(EU(22))  /*c__'est une erreur de la tools*/
    Public Const EU_INVALID_RCX_BOARD As Boolean = True
    Public Const EU_ADPCM_FORMAT_NOT_SUPPORTED As Boolean = True
    Public Const EU_INVALID_DIGITAL_CHANNEL As Boolean = True
    Public Const EU_SYSTEM_BUFFER_TOO_SMALL As Boolean = True
    Public Const EU_SOUND_FILE_TRUNCATED As Boolean = True
    ''' <summary>
    ''' EU_ISO_LAST is the Integer 22.
    ''' </summary>
    Public Const EU_ISO_LAST As Integer = 22
#End Region

#Region " EU_G              EU_RI Errors "
    Public Const EU_RI As Boolean = True         '/* RI Errors */

    ''' <summary>
    ''' The RI tools errors are Boolean True.
    ''' </summary>
    Public Const EU_CANT_CREATE_THREAD As Boolean = True
    Public Const EU_CANT_CREATE_EVENT As Boolean = True
    Public Const EU_CANT_ALLOCATE_BUFFER As Boolean = True
    Public Const EU_CHANNEL_ALREADY_USED As Boolean = True
    Public Const EU_CHANNEL_NOT_PRESENT As Boolean = True
    Public Const EU_NOT_ENOUGH_CHANNEL As Boolean = True
    Public Const EU_NOT_ENOUGH_MEMORY As Boolean = True '/* Not enough memory to allocate buffer */
    Public Const EU_NOT_ENOUGH_SPACE_ON_DISK As Boolean = True
    Public Const EU_CANT_WRITE_ON_DISK As Boolean = True
    Public Const EU_CANT_CREATE_SOUND_FILE As Boolean = True
    Public Const EU_CANT_CREATE_ENERGY_FILE As Boolean = True
    Public Const EU_NOT_ENOUGH_PIPE_NOTIFICATION As Boolean = True
    Public Const EU_CANT_WRITE_WAVE_HEADER As Boolean = True
    Public Const EU_INPUT_CHANNEL_NOT_AVAILABLE As Boolean = True
    Public Const EU_SOUND_FILE_IN_USE As Boolean = True
    Public Const EU_CANT_WRITE_AIFF_HEADER As Boolean = True
    '//Pour information header Id3 entier (debordement buffer donc Id3 pas supporte par les tools)
    Public Const EU_CANT_WRITE_ID3_HEADER As Boolean = True
    ''' <summary>
    ''' EU_RI_LAST is the Integer 18.
    ''' </summary>
    Public Const EU_RI_LAST As Integer = 18
#End Region

#Region " EU_G EU_BC Errors "
    '/* TOOLSetPlayFormat, TOOLPlayFile, ... */
    Public Const EU_BC As Boolean = True      '/*(EU(1D))*/        EU_BAD_CONTEXT
    ''' <summary>
    ''' The bad-context errors are Boolean True.
    ''' </summary>
    Public Const EU_CANT_CHANGE_FREQ As Boolean = True
    Public Const EU_CANT_CHANGE_FREQ_PLAYING As Boolean = True ';define EU_CANT_CHANGE_FREQ_PLAYING
    Public Const EU_FREQUENCY_NOT_SET As Boolean = True
    Public Const EU_STREAM_NOT_RUNNING As Boolean = True
    Public Const EU_BOARD_HAVE_NO_INPUT As Boolean = True
    Public Const EU_MUST_SET_RECORD_FMT_FIRST As Boolean = True
    Public Const EU_IMP_WITH_NOT_HOMOGENEOUS_FILE As Boolean = True
    Public Const EU_BOARD_HAVE_NO_ANALOG_OUTPUT As Boolean = True
    Public Const EU_IMP_IN_SCRUB_MODE As Boolean = True
    Public Const EU_IMP_WITHOUT_SCRUB_MODE As Boolean = True 'TBR001
    Public Const EU_LINEAR_NOT_SUPPORTED As Boolean = True
    Public Const EU_RISK_TO_SKIP_SOUND As Boolean = True
    Public Const EU_BOARD_HAVE_NO_ANALOG_INPUT As Boolean = True
    Public Const EU_WAVE_DATA_CHUNK_NOT_THE_LAST As Boolean = True
    Public Const EU_LAYER_3_NOT_ALLOWED As Boolean = True
    Public Const EU_NEED_MPEG_FMT_WITH_SUFFIX As Boolean = True
    Public Const EU_CANT_CHANGE_RECORD_FMT As Boolean = True
    Public Const EU_CANT_CHANGE_CACHE_STREAM As Boolean = True
    Public Const EU_INACCESSIBLE_PARAM As Boolean = True
    Public Const EU_STREAM_REF_INCOMPATIBILITY As Boolean = True ' Called with LAII stream not available
    Public Const EU_LOOP_INCOMPATIBILITY As Boolean = True
    Public Const EU_FADE_OVERLAP As Boolean = True
    Public Const EU_INCOMPATIBLE_FILE_FORMAT As Boolean = True
    Public Const EU_TOO_LATE As Boolean = True
    Public Const EU_CANT_CHANGE_ID3 As Boolean = True 'TBR041
    ''' <summary>
    ''' EU_BC_LAST is the Integer 26.
    ''' </summary>
    Public Const EU_BC_LAST As Integer = 26
#End Region

#Region " EU_G EU_BSP Errors "

#Region " BSP"
    Public Const EU_BSP As Boolean = True

    ''' <summary>
    ''' The parameter errors are Boolean True.
    ''' </summary>
    Public Const EU_INCORRECT_PARAMETER_1 As Boolean = True '//EU_INCORRECT_PARAMETERS_1  //   (EU(3C)) avant (EU(25))
    Public Const EU_INCORRECT_PARAMETER_2 As Boolean = True '//EU_INCORRECT_PARAMETERS_2
    Public Const EU_INCORRECT_PARAMETER_3 As Boolean = True          'EU_INCORRECT_PARAMETERS_3    // **** (EU(3E)) avant (EU(27))
    Public Const EU_INCORRECT_PARAMETER_4 As Boolean = True      'TBR003  EU_INCORRECT_PARAMETERS_4    // *** (EU(3F)) avant (EU(28))
    Public Const EU_INCORRECT_PARAMETER_5 As Boolean = True 'TBR003 EU_INCORRECT_PARAMETERS_5    // *** (EU(40)) avant (EU(29))
    Public Const EU_INCORRECT_PARAMETER_6 As Boolean = True 'TBR003
    Public Const EU_INCORRECT_PARAMETER_7 As Boolean = True 'TBR003
    Public Const EU_INCORRECT_PARAMETER_8 As Boolean = True 'TBR003
    Public Const EU_INCORRECT_PARAMETER_9 As Boolean = True 'TBR003
    Public Const EU_INCORRECT_PARAMETER_10 As Boolean = True 'TBR003

    Public Const EU_INCORRECT_PARAMETERS As Boolean = True

    Public Const EU_CANT_CREATE_HEADER As Boolean = True
    Public Const EU_FILE_POSITION_TOO_HIGH As Boolean = True
    Public Const EU_INCOMPATIBLE_SOUND_FORMAT As Boolean = True 'Sound format or mode not supported by this switch..
    Public Const EU_INVALID_FREQUENCY As Boolean = True             'EU_INVALID_FREQUENCY        (EU(44))
    Public Const EU_UNAVAILABLE_FREQUENCY As Boolean = True             'EU_UNAVAILABLE_FREQUENCY        (EU(45))
    Public Const EU_INVALID_MODE As Boolean = True             'EU_INVALID_MODE                    (EU(46))
    Public Const EU_UNAVAILABLE_MODE As Boolean = True 'EU_UNAVAILABLE_MODE                (EU(2C))
    Public Const EU_INVALID_FILE_FORMAT As Boolean = True
    Public Const EU_UNAVAILABLE_BITRATE As Boolean = True             'TBR021
    Public Const EU_EVENT_NOT_FOUND As Boolean = True                 'TBV021
    'TBV021a
    Public Const EU_INCORRECT_PARAMETER_11 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_12 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_13 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_14 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_15 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_16 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_17 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_18 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_19 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_20 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_21 As Boolean = True
    Public Const EU_INCORRECT_PARAMETER_22 As Boolean = True
    Public Const EU_UNAVAILABLE_HOST_FEATURE As Boolean = True 'TBR001/TRv001
    Public Const EU_INVALID_FILE_HANDLE As Boolean = True
    Public Const EU_CANT_MODIFIED_LOOP As Boolean = True 'TBR090
    Public Const EU_STREAM_USE_AS_REF As Boolean = True
    Public Const EU_BPM_INFO_NOT_AVAILABLE As Boolean = True
    Public Const EU_UNAVAILABLE_FEATURE As Boolean = True 'Generic error => TBV021a
    Public Const EU_ID3_CHUNK_CORRUPTED As Boolean = True
    ''' <summary>
    ''' EU_BSP_LAST is the Integer 41.
    ''' </summary>
    Public Const EU_BSP_LAST As Integer = 41
#End Region
#End Region

#Region "  EU_RT Runtime error codes "
    '********************************************************/
    ' EU_RT runtime error codes
    '/* (EU(50)) -> (EU(54)) */
    '********************************************************/
    Public Const EU_RT As Boolean = True   '// (EU(50))

    ''' <summary>
    ''' The runtime tools errors are Boolean True.
    ''' </summary>
    Public Const EU_BUFFERS_IN_DRIVER As Boolean = True '/* Application uses too many buffers without notification. */
    Public Const EU_RECORD_ABORTED As Boolean = True  '/* an error cases an abort of recording consult error code for more details */
    Public Const EU_PIPE_TIME_NOTIFY_NO_REASON As Boolean = True '/* Record pipe alarm without specific reason */
    ''' <summary>
    ''' EU_RT_LAST is the Integer 4.
    ''' </summary>
    Public Const EU_RT_LAST As Integer = 4

#End Region

#Region " EU_G EU_FC Errors "
    Public Const EU_FC As Boolean = True  ';define EU_FC 0x00b0
    Public Const EU_TIMECODE_CANT_BE_TRANSLATED As Boolean = True '//EU_TC_CANT_BE_READ  Only default error code WA_RT+E_OFFLINE_PARAM_MODIFIED...
    Public Const EU_INTERNAL_ERROR As Boolean = True
    ''' <summary>
    ''' EU_FC_LAST is the Integer 3.
    ''' </summary>
    Public Const EU_FC_LAST As Integer = 3
#End Region

#Region " EU_G Warnings "

    ''' <summary>
    ''' The WU_ warnings are Boolean True.
    ''' </summary>
    Public Const WU_UNREGISTER_UNKNOWN_APP As Boolean = True
    Public Const WU_SAMPLES_TRUNCATED As Boolean = True '/* Information end file moved after setposition TBR009 */
    Public Const WU_START_POSITION_MOVED As Boolean = True '/* the start pos must be after the end of the header */
    Public Const WU_HEADER_NOT_FOUND As Boolean = True '/* the header could not be read */
    Public Const WU_NOT_ENOUGH_SPACE As Boolean = True
    Public Const WU_NO_MORE_EVENT As Boolean = True '/* the application has reach the event limits */
    Public Const WU_END_POS_TOO_FAR As Boolean = True '/* end pos is after the end of the file */
    Public Const WU_INVALID_OFFLINE_HANDLE As Boolean = True
    Public Const WU_PHYSICAL_CHANNEL_NOT_FREE As Boolean = True
    Public Const WU_COMPUTER_CHANNEL_NOT_FREE As Boolean = True
    Public Const WU_PCX_LOADED_WITHOUT_INFO As Boolean = True
    Public Const WU_VPCX_LOADED_WITHOUT_INFO As Boolean = True
    Public Const WU_LEVEL_CURVE_TRUNCATED As Boolean = True '/* all the level points cannot be o_ v. 5.12.28 */
    Public Const WU_NOT_SYNCHRONIZED As Boolean = True
    Public Const WU_STREAM_USE_AS_REF As Boolean = True

    Public Const WU_MPEG_SUFFIX_IGNORED As Boolean = True

    Public Const WU_IBPM_CHUNK_CORRUPT As Boolean = True
    Public Const WU_BPM_CHUNK_CORRUPT As Boolean = True
    Public Const WU_SYSTEM_BUFFER_TOO_SMALL As Boolean = True '/* pipe won't be offline but size will change at load */

    Public Const WU_OFFLINE_SUSPEND As Boolean = True  '/* offline operation has been suspended */
    Public Const WU_OFFLINE_RESUME As Boolean = True '/* offline operation restart */

    Public Const WU_ID3_BUFFER_TOO_SMALL As Boolean = True '/* Id3 buffer not big enough to keep tag info read in file */
    Public Const WU_STREAM_REF_INCOMPATIBILITY As Boolean = True ' Stream is used as a reference with LaAI
    Public Const WU_FADE_OVERLAP As Boolean = True
    Public Const WU_TOO_LATE As Boolean = True '/* This cannot be achieved now. */
    Public Const WU_ID3V1_REQUIERED As Boolean = True '/* Tag ID3v1 are requiered. */
    Public Const WU_ID3V1_NOT_FOUND As Boolean = True '/* Tag ID3v1 are missing and requiered. */
    ''' <summary>
    ''' WU_LAST is the Integer 28.
    ''' </summary>
    Public Const WU_LAST As Integer = 28
#End Region

#Region "  ED_ Audio Board Specific Definitions"

    '/* Definitions for EquipmentMask parameter in TOOL_GetBoardFeaturesInfo */

    ' LEVEL supported equipment
    Public Const LEVEL_FEATURE_INPUT_LINE_MASK As Integer = &H1
    ''' <summary>
    ''' The input level features are bits 0 to 2, and the output line is bit 16. Input and output
    ''' therefore occupy separate halves of one 32-bit word, for example all three inputs plus the
    ''' output gives &amp;H10007.
    ''' </summary>
    Public Const LEVEL_FEATURE_INPUT_MICRO_MASK As Integer = &H2
    Public Const LEVEL_FEATURE_CD_INPUT_MASK As Integer = &H4
    Public Const LEVEL_FEATURE_OUTPUT_LINE_MASK As Integer = &H10000

    'IN ANALOG hardware equipment
    Public Const SMPTE_PRESENT_MASK As Integer = &H1
    ''' <summary>
    ''' The input hardware masks are bits 0 to 7, one per item.
    ''' </summary>
    Public Const PROGRAMMABLE_CLOCK_PRESENT_MASK As Integer = &H2
    Public Const MIDI_PRESENT_MASK As Integer = &H4
    Public Const INTERSYNC_PRESENT_MASK As Integer = &H8
    Public Const DIRECT_MEMORY_ACCESS_PRESENT_MASK As Integer = &H10
    Public Const VIDEO_CLOCK_PRESENT_MASK As Integer = &H20
    Public Const COBRANET_CLOCK_PRESENT_MASK As Integer = &H40
    Public Const GPIO_PRESENT_MASK As Integer = &H80

    'OUT ANALOG hardware equipment
    Public Const COM_PRESENT_MASK As Integer = &H1
    ''' <summary>
    ''' The output hardware masks restart at &amp;H1 and reuse the input bit numbers, so which item
    ''' a bit means depends on whether the input or output word was read.
    ''' </summary>
    Public Const AES3_ON_INTERNAL_CONNECTOR_PRESENT_MASK As Integer = &H2
    Public Const VSYNC_ON_INTERNAL_CONNECTOR_PRESENT_MASK As Integer = &H4
    Public Const VIRTUAL_DEVICE_CAPABILITY_PRESENT_MASK As Integer = &H8
    Public Const IS_VAR_BOARD_MASK As Integer = &H10
    Public Const ETHERSOUND_CLOCK_PRESENT_MASK As Integer = &H20

    ' Motherboard connection type information
    Public Const ANALOG_OUTPUTS_BALANCED As Integer = &H1
    ''' <summary>
    ''' Each connection kind uses one bit per direction and per balance, from &amp;H1 to &amp;H2000.
    ''' For example, balanced analog in and out together give &amp;H5.
    ''' </summary>
    Public Const ANALOG_OUTPUTS_UNBALANCED As Integer = &H2
    Public Const ANALOG_INPUTS_BALANCED As Integer = &H4
    Public Const ANALOG_INPUTS_UNBALANCED As Integer = &H8
    Public Const DIGITAL_OUTPUTS_BALANCED As Integer = &H10
    Public Const DIGITAL_OUTPUTS_UNBALANCED As Integer = &H20
    Public Const DIGITAL_INPUTS_BALANCED As Integer = &H40
    Public Const DIGITAL_INPUTS_UNBALANCED As Integer = &H80
    Public Const COBRANET_OUTPUTS_BALANCED As Integer = &H100
    Public Const COBRANET_OUTPUTS_UNBALANCED As Integer = &H200
    Public Const COBRANET_INPUTS_BALANCED As Integer = &H400
    Public Const COBRANET_INPUTS_UNBALANCED As Integer = &H800
    Public Const ETHERSOUND_OUTPUTS_BALANCED As Integer = &H1000
    Public Const ETHERSOUND_INPUTS_BALANCED As Integer = &H2000

#End Region

#End Region

#Region " Informations sur les wPcxDsp definies "

    ''' <summary>
    ''' A DSP state is &amp;H0 when free and &amp;HFF on exception. DSP_FIRST_SOFT to DSP_LAST_SOFT,
    ''' 1 to &amp;H7F (127), lie between them.
    ''' </summary>
    Public Const STATE_DSP_EXCEPTION As Integer = &HFF
    Public Const STATE_DSP_FREE As Integer = &H0

    Public Const DSP_FIRST_SOFT As Short = &H1
    Public Const DSP_LAST_SOFT As Integer = &H7F 'moins de 128 dsp differents

#Region " possible values for DspFeatures "

    ''' <summary>
    ''' DHS_PRESENT_MASK is the bit &amp;H4.
    ''' </summary>
    Public Const DHS_PRESENT_MASK As Integer = &H4
#Region " Masks for VPcxDspFeatures "

    ''' <summary>
    ''' The basic DSP abilities are bits 0 to 3. They reuse the numbers of DSP_CAN_TIME_STRETCH_MASK
    ''' to DSP_CAN_SCRUB_MASK, which belong to another feature word.
    ''' </summary>
    Public Const DSP_CAN_PLAY_MASK As Integer = &H1
    Public Const DSP_CAN_RECORD_MASK As Integer = &H2
    Public Const DSP_CAN_OFFLINE_MASK As Integer = &H4
    Public Const DSP_CAN_TIME_CODE_MASK As Integer = &H8

    ''' <summary>
    ''' The plugin masks start at &amp;H100, the same value as DSP_CAN_PR_LIN_16_MASK and
    ''' DSP_CAN_STREAM_EQ_LINEAR_MASK. The three meanings of &amp;H100 live in three separate words.
    ''' </summary>
    Public Const DSP_CAN_PLUGIN_ENCODER_MASK As Integer = &H100
    Public Const DSP_CAN_PLUGIN_DECODER_MASK As Integer = &H200
    Public Const DSP_CAN_PLUGIN_EFFECT_MASK As Integer = &H400

    ''' <summary>
    ''' The play/record format masks mirror STREAM_FMT_ bit for bit, so (dspFeatures And
    ''' STREAM_FMT_MPEGIII) equals (dspFeatures And DSP_CAN_PR_MPEGIII_MASK).
    ''' </summary>
    Public Const DSP_CAN_PR_MPEGI_MASK As Integer = &H20
    Public Const DSP_CAN_PR_MPEGII_MASK As Integer = &H40
    Public Const DSP_CAN_PR_MPEGIII_MASK As Integer = &H800

    Public Const DSP_CAN_PR_LIN_8_MASK As Integer = &H80
    Public Const DSP_CAN_PR_LIN_16_MASK As Integer = &H100
    Public Const DSP_CAN_PR_LIN_24_MASK As Integer = &H200
    Public Const DSP_CAN_PR_LIN_32_MASK As Integer = &H8000
    Public Const DSP_CAN_PR_GSM_MASK As Integer = &H1000
    Public Const DSP_CAN_PR_CELP_MASK As Integer = &H400      'Temporary avaible on PCXPOCKETV2
    Public Const DSP_CAN_PR_AAC_MASK As Integer = &H2000
    Public Const DSP_CAN_PR_WMA_MASK As Integer = &H4000
    Public Const DSP_CAN_PR_LIN_MULTICHANNEL_MASK As Integer = &H10000

    ''' <summary>
    ''' The effect masks are bits 0 to 4 and equal the TOOL_CAN_ effect flags.
    ''' </summary>
    Public Const DSP_CAN_TIME_STRETCH_MASK As Integer = &H1
    Public Const DSP_CAN_PITCH_SHIFT_MASK As Integer = &H2
    Public Const DSP_CAN_FREQUENCY_CONV_MASK As Integer = &H4
    Public Const DSP_CAN_SCRUB_MASK As Integer = &H8
    Public Const DSP_CAN_EQ_MPEG_MASK As Integer = &H10

    Public Const DSP_CAN_STREAM_FREQUENCY_CONV_MASK As Integer = &H20
    Public Const DSP_CAN_MAXIMIZER_MASK As Integer = &H40
    Public Const DSP_CAN_EQUALIZER_MASK As Integer = &H80
    Public Const DSP_CAN_STREAM_EQ_LINEAR_MASK As Integer = &H100
    ''' <summary>
    ''' The two MPEG EQ masks alias &amp;H10, and the two input audio masks below alias the
    ''' equalizer (&amp;H80) and maximizer (&amp;H40) bits.
    ''' </summary>
    Public Const DSP_CAN_STREAM_EQ_MPEG_MASK As Integer = &H10  'TBr047 DSP_CAN_STREAM_EQ_MPEG = DSP_CAN_EQ_MPEG

    'TBV041 +
    Public Const DSP_CAN_IN_AUDIO_EQ_MASK As Integer = &H80  'TBr047 DSP_CAN_IN_AUDIO_EQ = DSP_CAN_EQUALIZER_MASK
    Public Const DSP_CAN_IN_AUDIO_MX_MASK As Integer = &H40  'TBr047 DSP_CAN_IN_AUDIO_MX = DSP_CAN_MAXIMIZER_MASK
    'TBV041 -

#End Region

#End Region

#Region " possible values for HostFeatures "

    ''' <summary>
    ''' The host play and record masks are 1 and 2, and the host format masks repeat 1 and 2 in
    ''' another word.
    ''' </summary>
    Public Const HOST_CAN_PLAY_MASK As Integer = &H1
    Public Const HOST_CAN_RECORD_MASK As Integer = &H2

    Public Const HOST_CAN_PR_MPEGIII_MASK As Integer = &H1
    Public Const HOST_CAN_PR_AAC_MASK As Integer = &H2

#End Region

#End Region

#Region " Informations sur les effets possibles sur un pipe in ou out "


#Region "  Possible Effects "
    ''' <summary>
    ''' &amp;H1F covers bits 0 to 4, which are the time stretch, pitch, frequency, scrub and MPEG EQ
    ''' masks together. (x And EFFECT_ALL_MASK) keeps exactly those five effect bits.
    ''' </summary>
    Public Const EFFECT_ALL_MASK As Integer = &H1F
#End Region

#Region " possible command for EffectCmd "
    ''' <summary>
    ''' The effect commands are codes 0 to 2, with set as the default.
    ''' </summary>
    Public Const EFFECT_CMD_SET As Short = 0
    Public Const EFFECT_CMD_GET As Short = &H1
    Public Const EFFECT_CMD_REMOVE As Short = &H2
#End Region

#End Region

#Region " Informations sur les plug ins "

    ''' <summary>
    ''' The external effect actions are 0 to add and 1 to remove.
    ''' </summary>
    Public Const ADD_EXTERNAL As Integer = &H0
    Public Const SUP_EXTERNAL As Integer = &H1

#End Region

#Region " Informations sur les clocks "

#Region " Possible clock sources for clocktype "

    ''' <summary>
    ''' The clock types are sequential codes 0 to 9, not bits. This numbering differs from the
    ''' CLOCK_ codes above and from the *_TYPE source codes, so a value must stay with its own list.
    ''' </summary>
    Public Const CLOCK_TYPE_NONE As Integer = &H0
    Public Const CLOCK_TYPE_INTERNAL As Integer = &H1
    Public Const CLOCK_TYPE_SYNCHRO_CARD As Integer = &H2
    Public Const CLOCK_TYPE_UER_SYNCHRO As Integer = &H3
    Public Const CLOCK_TYPE_WORD_CLOCK As Integer = &H4
    Public Const CLOCK_TYPE_PROGRAMMABLE_CLOCK As Integer = &H5 'Only for PcxC
    Public Const CLOCK_TYPE_VIDEO As Integer = &H6              'Only for Pcx924
    Public Const CLOCK_TYPE_COBRANET As Integer = &H7           'Only for Pcx924
    Public Const CLOCK_TYPE_AES3_ON_INTERNAL_CONNECTOR As Integer = &H8    'WARNING Only available for PcxC
    Public Const CLOCK_TYPE_ETHERSOUND As Integer = &H9                    'Only for VxPocketV3 in first time

#Region " Possible Misc clock values for clocktype = CLOCK_TYPE_INTERNAL And Def_clock_reference = Clock_digital"
    ''' <summary>
    ''' The super word clock flag is the single bit &amp;H1.
    ''' </summary>
    Public Const CLOCK_MISC_SUPERWORDCLOCK_MASK As Integer = &H1
#End Region

#End Region

#Region " Informations sur les sources d'un switch "

    ''' <summary>
    ''' SRC_IN_USE and SRC_AVAILABLE are separate bits, 1 and 2, so a switch-source word is tested
    ''' for each with And.
    ''' </summary>
    Public Const SRC_IN_USE As Integer = &H1           ' Source de switch est libre
    Public Const SRC_AVAILABLE As Integer = &H2           ' Source de switch est utilisee par une source Pcx

#End Region

#Region " position dans les tableaux des informations sur les horloges "
    ''' <summary>
    ''' The clock indexes are 0 to 2, so a table of clock information needs three slots.
    ''' </summary>
    Public Const UER_CLOCK_INDEX As Short = &H0
    Public Const WCL_CLOCK_INDEX As Short = &H1
    Public Const VIDEO_CLOCK_INDEX As Short = &H2
#End Region

#End Region

#Region " Informations sur les parametres d'un pipe "

#Region " OEM Parameters set In TOOLSetupSetDspParameters "

#Region " Pipe Mode "
    ''' <summary>
    ''' The pipe mode options are bits 0 to 7 and fit one byte. For example, skip-sound plus
    ''' PCM-only gives &amp;H41.
    ''' </summary>
    Public Const P_UNDERRUN_SKIP_SOUND_MASK As Integer = &H1
    Public Const P_PREPARE_FOR_MPEG3_MASK As Integer = &H2
    Public Const P_DO_NOT_RESET_ANALOG_LEVELS As Integer = &H4
    Public Const P_ALLOW_UNDER_ALLOCATION_MASK As Integer = &H8
    Public Const P_DATA_MODE_MASK As Integer = &H10
    Public Const P_UNDERRUN_SKIP_ALL_MASK As Integer = &H20
    Public Const P_PCM_ONLY_MASK As Integer = &H40          'TBr054
    Public Const P_RESET_TIMECODE_REFERENCE_ONSTART As Integer = &H80   'V5.51.22
#End Region

    ''' <summary>
    ''' The start and pause timing codes are 0, immediate, and 1, on synchro.
    ''' </summary>
    Public Const START_PAUSE_IMMEDIATE As Short = 0
    Public Const START_PAUSE_ON_SYNCHRO As Short = 1
#End Region

#Region " Clock And Source "

    ''' <summary>
    ''' The output validation bits are &amp;H1 to &amp;H8. By name they pair with the PmwUer,
    ''' PmwMPEG, PmwBackward and PmwUerExtra arguments of TOOLPipeDefineDigitalOutputEx. Setting all
    ''' four gives &amp;HF.
    ''' </summary>
    Public Const OUT_PIPE_SET_PARAM_UER_MASK As Integer = &H1
    Public Const OUT_PIPE_SET_PARAM_MPEG_MASK As Integer = &H2
    Public Const OUT_PIPE_SET_PARAM_BACKWARD_MASK As Integer = &H4
    Public Const OUT_PIPE_SET_PARAM_UER_EXTRA_MASK As Integer = &H8
    ''' <summary>
    ''' IN_PIPE_SET_PARAM_PROPERTIES_MASK and IN_PIPE_SET_PARAM_MIC_48V_MASK are both &amp;H2, so
    ''' setting one sets the other.
    ''' </summary>
    Public Const IN_PIPE_SET_PARAM_SOURCE_MASK As Integer = &H1
    Public Const IN_PIPE_SET_PARAM_PROPERTIES_MASK As Integer = &H2
    Public Const IN_PIPE_SET_PARAM_MIC_48V_MASK As Integer = &H2
    Public Const IN_PIPE_SET_PARAM_UER_SRC_MASK As Integer = &H4

    'ex-OEM: check if pipe should use splitter or decoder
    Public Const PARM_MODE_DEFAULT As Short = &H0
    ''' <summary>
    ''' The parameter modes are 0, default, and 1, extended.
    ''' </summary>
    Public Const PARM_MODE_EXTENDED As Short = &H1
#End Region

#Region " Time stretching,Pitch shift, frequency change and Scrub mode "
    ''' <summary>
    ''' All four mode selectors are 0, so each effect has a single mode value.
    ''' </summary>
    Public Const PARM_SC_MODE_SPEED_FACTOR As Short = 0       'TBr028
    Public Const PARM_CF_MODE_CODE As Short = 0       'TBr028
    Public Const PARM_TS_MODE_SPEED_FACTOR As Short = 0       'TBr028
    Public Const PARM_PS_MODE_PITCH_FACTOR As Short = 0       ' ***
#End Region

#Region " Equalizer "

    ''' <summary>
    ''' The EQUALIZER_ codes run 1 to 3, with low-pass first, the reverse of the TOOL_EQ_ order.
    ''' </summary>
    Public Const EQUALIZER_LOWPASS_FILTER As Short = 1
    Public Const EQUALIZER_BELL_FILTER As Short = 2
    Public Const EQUALIZER_HIGHPASS_FILTER As Short = 3

#End Region

#End Region

#Region " Informations sur les parametres possibles d'un tampon "

#Region " Possible Mask "

    'SetparamMask
    Public Const OUT_STREAM_SET_LEVEL_LEFT_AUDIO1 As Integer = &H1
    ''' <summary>
    ''' The output stream level bits run from &amp;H1 to &amp;H80. The left and right levels for
    ''' audio 1 and 2 are bits 0 to 3, the stream levels bits 4 and 5, and the mutes bits 6 and 7.
    ''' </summary>
    Public Const OUT_STREAM_SET_LEVEL_LEFT_AUDIO2 As Integer = &H2
    Public Const OUT_STREAM_SET_LEVEL_RIGHT_AUDIO1 As Integer = &H4
    Public Const OUT_STREAM_SET_LEVEL_RIGHT_AUDIO2 As Integer = &H8
    Public Const OUT_STREAM_SET_LEVEL_STREAM_1 As Integer = &H10
    Public Const OUT_STREAM_SET_LEVEL_STREAM_2 As Integer = &H20
    Public Const OUT_STREAM_SET_LEVEL_MUTE_1 As Integer = &H40
    Public Const OUT_STREAM_SET_LEVEL_MUTE_2 As Integer = &H80

    '--------------------------------------------------
    'Number of different level possible
    'NOTE - 18 + 0 + '-110 et moins'
    Public Const MAX_CURVE_LEVELS As Short = 28
    '--------------------------------------------------

#End Region

#Region "  SyncLevels  "

    'OUT: SetSyncLevel1Mask
    Public Const OUT_STREAM_SET_SYNC_LEVEL1_MASK As Integer = &H1

    'OUT: SyncLevel1Value if(SetParamLevelOn) &&(SetParamSynchroLevelMask)
    Public Const OUT_STREAM_SET_SYNC_LEVEL1_OFF As Integer = &H1
    ''' <summary>
    ''' The ON and OFF values are inverted relative to their names' usual order: ON is 0 and OFF is
    ''' 1.
    ''' </summary>
    Public Const OUT_STREAM_SET_SYNC_LEVEL1_ON As Integer = &H0

#End Region

#Region "  SetLevel  "

    'OUT: SetLevelMask
    Public Const OUT_AUDIO_SET_LEVEL_ANALOG_MASK As Integer = &H1
    ''' <summary>
    ''' The output audio level bits run from &amp;H1 to &amp;H20. The two backward-compatible mutes
    ''' take &amp;H10 and &amp;H20.
    ''' </summary>
    Public Const OUT_AUDIO_SET_LEVEL_DIGITAL_MASK As Integer = &H2
    Public Const OUT_AUDIO_SET_LEVEL_MONITOR_MASK As Integer = &H4
    Public Const OUT_AUDIO_SET_LEVEL_MUTE_MASK As Integer = &H8
    Public Const OUT_AUDIO_SET_LEVEL_MUTE_M1_MASK As Integer = &H10    '// 16 for backward compatibility (M1,M2)
    Public Const OUT_AUDIO_SET_LEVEL_MUTE_M2_MASK As Integer = &H20

#End Region
#End Region

#Region " Informations sur les parametres du mode 'Strings Commands' "


#End Region

#Region " Informations sur les parametres possibles d'un audio en IN "

#Region "  SetLevel  "
    ' 11 bits ie 2047 de 0 (-24db) -> 2047(6db) 
    'Adapted to a sample format 16 bits => 12 bits value needed 4096
    Public Const MAX_LCURVE_STEP As Integer = &H3FFF

    'IN: SetLevelMask
    Public Const IN_AUDIO_SET_LEVEL_ANALOG_MASK As Integer = &H1
    ''' <summary>
    ''' The input level bits run from &amp;H1 to &amp;H10. MAX_LCURVE_STEP just above is &amp;H3FFF,
    ''' which is 16383 or 2^14 - 1.
    ''' </summary>
    Public Const IN_AUDIO_SET_LEVEL_DIGITAL_MASK As Integer = &H2
    Public Const IN_AUDIO_SET_LEVEL_MICRO_MASK As Integer = &H4
    Public Const IN_AUDIO_SET_LEVEL_MUTE_ANALOG_MASK As Integer = &H8
    Public Const IN_AUDIO_SET_LEVEL_MUTE_MICRO_MASK As Integer = &H10

#End Region
#End Region

#Region " Information sur les parametres possible d'un pipe "

#Region "  SetStreamIn Param  "
    'IN: ParamMask
    Public Const IN_AUDIO_SET_PARAM_MIC48V_MASK As Integer = &H1
#End Region

#End Region

#Region " Informations sur les parametres possibles pour les evenements "

#Region "  Type Of Differed Command / Notification "

    'Bit Number in Status for Execution status=PARAM_EVENT,PARAM_STATUS
    Public Const BIT_DIFFERED_COMMAND As Short = &H0
    ''' <summary>
    ''' These are bit positions, not masks, and the mask is 1 &lt;&lt; position. Differed plus
    ''' notified is (1 &lt;&lt; 0) Or (1 &lt;&lt; 1), which gives 3. BIT_RESERVED (3) is still a
    ''' position.
    ''' </summary>
    Public Const BIT_NOTIFIED_COMMAND As Short = &H1
    Public Const BIT_TIME_RELATIVE_TO_BUFFER As Short = &H2
    Public Const BIT_RESERVED As Short = &H3      'Replaced by BIT_TIME_RELATIVE_TO_BUFFER
    '0 : Reference is valid only at time <t>
    '1 : Reference is valid during buffer execution
    'BIT_DIFFERED_COMMAND   : Differed/Immediate Bit
    'BIT_NOTIFIED_COMMAND   : Notify/Not Notify Bit
    'BIT_TIME_RELATIVE_TO_BUFFER : Time P relative to buffer
    '                                  instead of Pipe.
    '                                  WARNING this option will be
    '                                  valid only
    '                                  it's not possible to
    '                                  start a sound at a certains
    '                                  time and duration because when
    '                                  DSP_*COMMANDREADY is received
    '                                  the command time is considerated
    '                                  As done.
    '                                  Valid only with available execution
    '                                  command PARAM_EVENT_STREAM_TIME
    '                                  command DSP_SETSAMPLE
    'BIT_STREAM_TIME              : Time P relative to strean time
    '                               instead of pipe time
    '                               ignored with SET_LEVELCURVE which use POINT_STREAM_TIME
    Public Const BIT_STREAM_TIME As Short = &H4
    ''' <summary>
    ''' BIT_CANCELLED_COMMAND (5) and BIT_AFTER_BUFFER_TIME (6) give the masks &amp;H20 and
    ''' &amp;H40.
    ''' </summary>
    Public Const BIT_CANCELLED_COMMAND As Short = &H5  '//PATCH PCX921   
    Public Const BIT_AFTER_BUFFER_TIME As Short = &H6


#End Region

#Region "  Execution Event  "


#Region " Execution of differed commands "
    'ExecStatus
    'for differed or Notified commands
    '   PARAM_EVENT                 ##status (byte 1) : used
    '   PARAM_STATUS                ##status (byte 2,3)

    'Available Execution Event value
    'Difference between robot commands and Notifications
    'is that
    'All commands will be Notified
    'but not all execution robot will send Notion event
    'because of inter-command link
    '//Only Play/Rec States
    '//Common execution event
#End Region
    ''' <summary>
    ''' The notification codes run from &amp;H0 to &amp;HA. OUT_STREAM_PARAMETER_NOTIFIED and
    ''' OUT_STREAM_FORMAT_NOTIFIED share 4, so a received 4 matches both.
    ''' </summary>
    Public Const ALL_CMDS_NOTIFIED As Integer = &H0
    Public Const START_STREAM_NOTIFIED As Integer = &H1
    Public Const PAUSE_STREAM_NOTIFIED As Integer = &H2
    Public Const OUT_STREAM_LEVEL_NOTIFIED As Integer = &H3
    Public Const OUT_STREAM_PARAMETER_NOTIFIED As Integer = &H4
    Public Const OUT_STREAM_FORMAT_NOTIFIED As Integer = &H4
    'Dsp execution notification event
    Public Const PIPE_TIME_NOTIFIED As Integer = &H5
    Public Const OUT_AUDIO_LEVEL_NOTIFIED As Integer = &H6
    'Not recommende to use OUT_STREAM_LEVEL_CURVE_NOTIFIED 0x07 in DSPs_48A and 0x0f in DSPs_56300_V2
    'Use OutStreamLevelNotified instead
    Public Const OUT_STREAM_LEVEL_CURVE_NOTIFIED As Integer = &H7 '(Not sent PR131/PR 6919)
    ''' <summary>
    ''' STREAM_TIME_NOTIFIED, the extra-parameter code and BUFFER_TAG_NOTIFIED continue the sequence
    ''' at 8, 9 and &amp;HA.
    ''' </summary>
    Public Const STREAM_TIME_NOTIFIED As Integer = &H8
    Public Const OUT_STREAM_EXTRAPARAMETER_NOTIFIED As Integer = &H9
    Public Const BUFFER_TAG_NOTIFIED As Integer = &HA

#Region "YOU NEED TO MODIFY NUMBER"

    'If this number fit with certains execution No notificatio still must occured
    Public Const UNKNOWN_COMMAND_NOTIFIED As Integer = &HFFFF 'Only used for DCxSetEventNotifyEx,DCxPipe setEventNotifyEx, PcxTool
    'NO MODIFICATION POSSIBLE ANYMORE

#End Region


#End Region

#End Region

#Region " Information sur les parametres possible d'un uer "

#Region " map UER StatusInfos info d'origine rx digital "
    ''' <summary>
    ''' The UER sync states are codes 0 to 2.
    ''' </summary>
    Public Const UER_SYNC_UNKNOWN As Short = 0
    Public Const UER_NO_SYNC As Short = 1
    Public Const UER_SYNC_PRESENT As Short = &H2
#End Region

#End Region

#Region " Informations sur les parametres possible d'un pipe "

#Region " Pipe state Possible value "

    ''' <summary>
    ''' STATE_PAUSED is 0, so an unset state reads as paused.
    ''' </summary>
    Public Const STATE_STARTED As Integer = &H1
    Public Const STATE_PAUSED As Integer = &H0      'NoPause comme ca DSP_StartPipeResaCmd, StartPipeCmd EndOfKillPipe
#End Region

#End Region

#Region " Informations sur les parametres possible d'un stream "

#Region " Channel Possible Value"
    ''' <summary>
    ''' CHANNELS_MONO and CHANNELS_STEREO are the same counts as MONO and STEREO.
    ''' </summary>
    Public Const CHANNELS_MONO As Short = &H1
    Public Const CHANNELS_STEREO As Short = &H2
#End Region

#Region " Format du fichier Possible "

#Region " Linear Information "
    ''' <summary>
    ''' Here big-endian is 1 and little-endian is 2, the opposite order to LIN_INTEL and
    ''' LIN_MOTOROLA.
    ''' </summary>
    Public Const LINEAR_BIG_ENDIAN As Short = &H1
    Public Const LINEAR_LITTLE_ENDIAN As Short = &H2

    ''' <summary>
    ''' The LINEAR_ values equal PCM_8BITS_FMT to PCM_32BITS_FMT: 8, 16, 24 and 32.
    ''' </summary>
    Public Const LINEAR_8 As Short = &H8
    Public Const LINEAR_16 As Short = &H10
    Public Const LINEAR_24 As Short = &H18
    Public Const LINEAR_32 As Short = &H20
#End Region

#Region " Mpeg Information "

    ''' <summary>
    ''' The MPEG channel modes are 0 to 3, with stereo as the default.
    ''' </summary>
    Public Const MPEG_MODE_STEREO As Short = &H0
    Public Const MPEG_MODE_JOINT_STEREO As Short = &H1
    Public Const MPEG_MODE_DUAL_CHANNEL As Short = &H2
    Public Const MPEG_MODE_MONO As Short = &H3

#Region " Info pour la compression fichier MPEG "

    ''' <summary>
    ''' The joint stereo modes are 0 to 4, extended to 6 and then to 8 by the groups below.
    ''' </summary>
    Public Const MPEG_JSTEREO_MODE_AUTO As Short = &H0
    Public Const MPEG_JSTEREO_MODE_1 As Short = &H1
    Public Const MPEG_JSTEREO_MODE_2 As Short = &H2
    Public Const MPEG_JSTEREO_MODE_3 As Short = &H3
    Public Const MPEG_JSTEREO_MODE_4 As Short = &H4

    'TBR022a
    Public Const MPEG_LIII_JSTEREO_MODE_STEREO As Short = &H5
    Public Const MPEG_LIII_JSTEREO_MODE_INTENSITY As Short = &H6

#Region " Info pour la compression en MIXART "
    Public Const MPEG_JSTEREO_MODE_MSSTEREO As Short = &H7
    Public Const MPEG_JSTEREO_MODE_MS_AND_INTENSITY As Short = &H8
#End Region

    ' MPEG preemp possibilites
    Public Const MPEG_PREEMP_NONE As Short = &H0
    ''' <summary>
    ''' The pre-emphasis codes are 0, 1 and 3, with 2 left unnamed.
    ''' </summary>
    Public Const MPEG_PREEMP_50_15 As Short = &H1
    Public Const MPEG_PREEMP_J17 As Short = &H3
#End Region

#Region " GSM Information "

    ''' <summary>
    ''' The GSM byte orders here are 1 to 3, while the GSM_ENDIAN_ values above are &amp;H11 to
    ''' &amp;H13 plus a header bit, so the two groups are different encodings.
    ''' </summary>
    Public Const GSM_BIG_ENDIAN As Short = &H1
    Public Const GSM_LITTLE_ENDIAN As Short = &H2
    Public Const GSM_MSFT As Short = &H3
#End Region

#End Region

#End Region

#End Region

#End Region

#Region " Fonctions de la TOOLS "

    ''' <summary>
    ''' hInstPCX is Integer, the same type that LoadLibrary returns and FreeLibrary takes below.
    ''' </summary>
    Private hInstPCX As Integer

    ''' <summary>
    ''' Each Declare binds a VB name to an export of pcxtl2np.dll. The library is located on the
    ''' first call, so a missing DLL or entry point surfaces only then, as a runtime exception. With
    ''' no Ansi or Unicode keyword, String arguments are marshalled as ANSI. ByRef arguments pass an
    ''' address, which is how results such as PmpptPipeAllocated come back.
    ''' </summary>
    Public Declare Function TOOLAllocatePipe Lib "pcxtl2np.dll" (ByVal PmwMode As Short, ByRef PmpwPhysicalChannel As Short, ByVal PmwNbStreams As Short, ByVal PmwInOut As Short, ByVal PmwSupportedFormats As Short, ByVal PmdwMaxBitRate As Integer, ByRef PmpptPipeAllocated As Integer) As Integer
    ''' <summary>
    ''' The Ex and Ex2 forms add buffer size, host formats and extra parameters. In Ex2,
    ''' PmpwNbStreams is ByRef, so the stream count can come back changed.
    ''' </summary>
    Public Declare Function TOOLAllocatePipeEx Lib "pcxtl2np.dll" (ByVal PmwMode As Short, ByRef PmpwPhysicalChannel As Short, ByVal PmwNbStreams As Short, ByVal PmwInOut As Short, ByVal PmwSupportedFormats As Short, ByVal PmdwMaxBitRate As Integer, ByVal PmdwExtraParams As Integer, ByVal PmdwBufferSizeInMs As Integer, ByVal PmdwSupportedHostFormats As Integer, ByRef PmpptPipeAllocated As Integer) As Integer
    Public Declare Function TOOLAllocatePipeEx2 Lib "pcxtl2np.dll" (ByVal PmwMode As Short, ByRef PmpwPhysicalChannel As Short, ByRef PmpwNbStreams As Short, ByVal PmwInOut As Short, ByVal PmwStreamsAllocMode As Short, ByVal PmwSupportedFormats As Short, ByVal PmdwMaxBitRate As Integer, ByVal PmdwExtraParams As Integer, ByVal PmdwBufferSizeInMs As Integer, ByVal PmwEffect As Short, ByRef PmpptPipeAllocated As Integer, ByVal PmdwHostSupportedFormats As Integer, ByRef PmpReserved1 As Integer) As Integer
    ''' <summary>
    ''' The playlist is cleared per pipe and stream, with PmwClearMode taking one of TOOL_CLEAR_ALL,
    ''' TOOL_CLEAR_KEEP_REF or TOOL_CLEAR_REMOVE_REF.
    ''' </summary>
    Public Declare Function TOOLClearPlayList Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByVal PmhFirstFileHandle As Integer, ByVal PmwClearMode As Short, ByVal PmdwReserved1 As Integer, ByVal PmdwReserved2 As Integer) As Integer
    ''' <summary>
    ''' The conversion calls take the target format as a set of Short fields, plus an event handle
    ''' and a message number. The Ex and Part forms return an offline handle through
    ''' PmpotOfflineHandle, which the TOOLOffline operations further down take as PmotOfflineHandle.
    ''' </summary>
    Public Declare Function TOOLConvert Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmwNbSourceFiles As Short, ByVal PmszTargetFileName As String, ByVal PmwMode As Short, ByVal PmwExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmwAncillaryData As Short, ByVal PmbPaddingBit As Integer, ByVal PmdwFrequency As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer) As Integer
    Public Declare Function TOOLConvertEx Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmwNbSourceFiles As Short, ByVal PmszTargetFileName As String, ByVal PmwMode As Short, ByVal PmwExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmwAncillaryData As Short, ByVal PmbPaddingBit As Integer, ByVal PmdwFrequency As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    Public Declare Function TOOLConvertGetMemFileSize Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmwNbSourceFiles As Short, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmwMode As Short, ByVal PmwExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmwAncillaryData As Short, ByVal PmbPaddingBit As Integer, ByVal PmdwFrequency As Integer, ByRef PmpdwDataSize As Integer, ByRef PmpdwOverHead As Integer) As Integer
    Public Declare Function TOOLConvertPart Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmszTargetFileName As String, ByVal PmwMode As Short, ByVal PmwExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmwAncillaryData As Short, ByVal PmbPaddingBit As Integer, ByVal PmdwFrequency As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' The levels are Singles, one for each side.
    ''' </summary>
    Public Declare Function TOOLConvertSetLevel Lib "pcxtl2np.dll" (ByVal PmfLeftValue As Single, ByVal PmfRightValue As Single) As Integer
    ''' <summary>
    ''' The Boolean-style parameters are Integers. VB True passed as an Integer is -1 and False is
    ''' 0.
    ''' </summary>
    Public Declare Function TOOLDebug Lib "pcxtl2np.dll" (ByVal PmbOn As Integer, ByVal PmbDisplayOnScreen As Integer, ByVal PmbWriteOnStderr As Integer, ByVal PmbReportWarnings As Integer) As Integer
    Public Declare Function TOOLDisplayError Lib "pcxtl2np.dll" (ByVal PmeError As Short, ByVal PmszStringToAdd As String, ByVal PmbDisplayOnScreen As Integer, ByVal PmbWriteOnStderr As Integer) As Integer
    ''' <summary>
    ''' BPM extraction also runs offline and hands back an offline handle, like the conversions.
    ''' </summary>
    Public Declare Function TOOLExtractBPM Lib "pcxtl2np.dll" (ByVal PmszSourceBPMFileName As String, ByVal PmszTargetBPMFileName As String, ByVal PmszTargetWaveBPMFileName As String, ByVal PmfBPMEstimate As Single, ByVal PmfAdaptSpeed As Single, ByVal PmdwDownBeatPos As Integer, ByVal PmbStartFromHere As Integer, ByVal PmbUseBPMAdaption As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    Public Declare Function TOOLExtractEnergy Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSoundFileName As String, ByVal PmszEnergyFileName As String, ByVal PmdwResolution As Integer, ByVal PmwFormat As Short, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    Public Declare Function TOOLExtractEnergyPart Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSoundFileName As String, ByVal PmszEnergyFileName As String, ByVal PmwTimeUnit As Short, ByRef PmpdwStartPos As Integer, ByRef PmpdwEndPos As Integer, ByVal PmdwResolution As Integer, ByVal PmwFormat As Short, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' The fast forms take fewer arguments than the full allocate, play and record calls.
    ''' </summary>
    Public Declare Function TOOLFastAllocatePipe Lib "pcxtl2np.dll" (ByVal PmwMode As Short, ByRef PmpwPhysicalChannel As Short, ByVal PmwInOut As Short, ByRef PmpptPipeAllocated As Integer) As Integer
    Public Declare Function TOOLFastPlayFile Lib "pcxtl2np.dll" (ByVal PmszFileName As String, ByRef PmpptPipeOutHandle As Integer, ByRef PmpstStreamHandle As Integer) As Integer
    Public Declare Function TOOLFastRecordFile Lib "pcxtl2np.dll" (ByVal PmszFileName As String, ByVal PmbOverWrite As Integer, ByVal PmwMode As Short, ByVal PmwExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmdwFrequency As Integer, ByRef PmpptPipeInHandle As Integer, ByRef PmpstStreamHandle As Integer) As Integer
    ''' <summary>
    ''' The BWF strings are passed ByVal. Their lengths relate to the BWF_ size constants above, and
    ''' PmwSizeMaxHistory carries the history limit.
    ''' </summary>
    Public Declare Function TOOLFileBWFInfo Lib "pcxtl2np.dll" (ByVal PmszFileName As String, ByVal PmwUnit As Short, ByVal PmwSizeMaxHistory As Short, ByVal PmszDescription As String, ByVal PmszDetails As String, ByVal PmszOriginator As String, ByVal PmszOriginatorReference As String, ByVal PmszDate As String, ByVal PmszTime As String, ByVal PmszCodingHistory As String, ByRef PmpdwDuration As Integer) As Integer
    Public Declare Function TOOLFileGetNormalizeInfo Lib "pcxtl2np.dll" (ByVal PmwOfflineChannel As Short, ByVal PmszSourceFileName As String, ByVal PmfSoundThreshold As Single, ByVal PmdwSoundThresholdDuration As Integer, ByVal PmfSilenceThreshold As Single, ByVal PmdwSilenceThresholdDuration As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpfeakRightLevel As Single, ByRef PmpfPeakLeftLevel As Single, ByRef PmpfPeakBothLevel As Single, ByRef PmpfAverageRightLevel As Single, ByRef PmpfAverageLeftLevel As Single, ByRef PmpfAverageBothLevel As Single, ByRef PmpdwSilenceNumber As Integer, ByRef PmpdwSilenceOffset As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' Each ID3 buffer size is ByRef, so the native side can report a size back through the same
    ''' variable, alongside the type flags in PmpwID3FileType.
    ''' </summary>
    Public Declare Function TOOLFileID3Info Lib "pcxtl2np.dll" (ByVal PmszFileName As String, ByRef PmpwID3FileType As Short, ByRef PmpdwID3v2BufferSize As Integer, ByVal PmpszID3v2Buffer As String, ByRef PmpdwID3LyricsBufferSize As Integer, ByVal PmpszID3LyricsBuffer As String, ByRef PmpdwID3v1BufferSize As Integer, ByVal PmpszID3v1Buffer As String) As Integer
    ''' <summary>
    ''' The file format fields come back through ByRef Shorts and Integers. The Ex form adds
    ''' PmdwOptions and PmpdwExtraInfos for the CHECK_VBR and IS_VBR flags.
    ''' </summary>
    Public Declare Function TOOLFileInfo Lib "pcxtl2np.dll" (ByVal PmszFileName As String, ByVal PmwTimeUnit As Short, ByRef PmpwMode As Short, ByRef PmpwExtraStereo As Short, ByRef PmpwCompression As Short, ByRef PmpwFileType As Short, ByRef PmpwLayerEndian As Short, ByRef PmpwBitRate As Short, ByRef PmpwAncillaryData As Short, ByRef PmpbPaddingBit As Integer, ByRef PmpdwFrequency As Integer, ByRef PmpdwDuration As Integer) As Integer
    Public Declare Function TOOLFileInfoEx Lib "pcxtl2np.dll" (ByVal PmszFileName As String, ByVal PmwTimeUnit As Short, ByVal PmdwOptions As Integer, ByRef PmpwMode As Short, ByRef PmpwExtraStereo As Short, ByRef PmpwCompression As Short, ByRef PmpwFileType As Short, ByRef PmpwLayerEndian As Short, ByRef PmpwBitRate As Short, ByRef PmpwAncillaryData As Short, ByRef PmpbPaddingBit As Integer, ByRef PmpdwFrequency As Integer, ByRef PmpdwDuration As Integer, ByRef PmpdwExtraInfos As Integer) As Integer
    ''' <summary>
    ''' The application and audio owner queries return a name string and a window handle.
    ''' </summary>
    Public Declare Function TOOLGetApplicationList Lib "pcxtl2np.dll" (ByRef PmpwAppNumber As Short, ByVal PmszName As String, ByRef PmphWindowHandle As Integer, ByRef PmpuAskFreeMsg As Integer) As Integer
    Public Declare Function TOOLGetAudioOwner Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByRef PmpwHandled As Short, ByVal PmszName As String, ByRef PmphWindowHandle As Integer, ByRef PmpuAskFreeMsg As Integer) As Integer
    ''' <summary>
    ''' PmppdwArrayPos and PmppfArrayTempo are ByRef Integers, so they receive a 32-bit value that
    ''' the native side writes.
    ''' </summary>
    Public Declare Function TOOLGetBPMInfo Lib "pcxtl2np.dll" (ByVal PmszSourceFileName As String, ByVal PmwTimeUnit As Short, ByRef PmpdwStartPos As Integer, ByRef PmpdwEndPos As Integer, ByRef PmpdwArraySize As Integer, ByRef PmpfInitialEstimatedBPM As Single, ByRef PmpfInitialBPM As Single, ByRef PmpdwOriginalFrequency As Integer, ByRef PmpdwFirstBPMPos As Integer, ByRef PmpdwLastBPMPos As Integer, ByRef PmppdwArrayPos As Integer, ByRef PmppfArrayTempo As Integer, ByRef PmpdwReserved1 As Integer, ByRef PmpdwReserved2 As Integer) As Integer
    ''' <summary>
    ''' The board queries are addressed by IO channel plus direction (PmwInOut) and return
    ''' equipment, format and feature words built from the masks above.
    ''' </summary>
    Public Declare Function TOOLGetBoardExternalClock Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwChannelInOut As Short, ByVal PmwClockType As Short, ByRef PmpbClockPresent As Integer, ByRef PmpdwClockValue As Integer) As Integer
    Public Declare Function TOOLGetBoardFeaturesInfo Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByRef PmpdwSupportedPlayFormats As Integer, ByRef PmpdwHostSupportedPlayFormats As Integer, ByRef PmpdwSupportedRecordFormats As Integer, ByRef PmpdwHostSupportedRecordFormats As Integer, ByRef PmpdwSupportedPlayEffects As Integer, ByRef PmpdwSupportedRecordEffects As Integer, ByRef PmpdwSupportedDspFeatures As Integer, ByRef PmpdwReserved1 As Integer, ByRef PmpdwReserved2 As Integer) As Integer
    Public Declare Function TOOLGetBoardInfos Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByRef PmpwBoardType As Short, ByRef PmpwBus As Short, ByRef PmpwFirstInput As Short, ByRef PmpwNbInputs As Short, ByRef PmpwFirstOutput As Short, ByRef PmpwNbOutputs As Short) As Integer
    Public Declare Function TOOLGetBoardInfosEx Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByVal PmwLogicalNameMaxSize As Short, ByRef PmpwBoardType As Short, ByRef PmpwBus As Short, ByRef PmpwFirstInput As Short, ByRef PmpwNbInputs As Short, ByRef PmpwFirstOutput As Short, ByRef PmpwNbOutputs As Short, ByVal PmpszLogicalName As String, ByRef PmpdwLogicalNumber As Integer, ByRef PmpReserved1 As Integer, ByRef PmpReserved2 As Integer) As Integer
    Public Declare Function TOOLGetBoardLogicalInfo Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByVal PmwLogicalNameMaxSize As Short, ByVal PmpszLogicalName As String, ByRef PmpdwLogicalNumber As Integer, ByRef PmpbUnused As Integer) As Integer
    Public Declare Function TOOLGetBoardName Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByVal PmwSizeMax As Short, ByVal PmszBoardName As String) As Integer
    Public Declare Function TOOLGetBoardOEMInformation Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByVal PmcOEMNumber As Byte, ByRef PmpcOEMInfo As Byte) As Integer
    Public Declare Function TOOLGetBoardSerialNumber Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByVal PmwSizeMax As Short, ByVal PmszSerialNumber As String) As Integer
    Public Declare Function TOOLGetCurrentDllPath Lib "pcxtl2np.dll" (ByVal PmhDllHandle As Integer, ByVal PmszCurrentDllPath As String) As Integer
    ''' <summary>
    ''' The digital input clock query returns presence as an Integer Boolean and the clock value as
    ''' an Integer.
    ''' </summary>
    Public Declare Function TOOLGetDigitalInputExternalClock Lib "pcxtl2np.dll" (ByVal PmwInputChannel As Short, ByRef PmpbClockPresent As Integer, ByRef PmpdwClockValue As Integer) As Integer
    ''' <summary>
    ''' The error code parameter is a Short, matching the width of TOOLGetLastError's return.
    ''' </summary>
    Public Declare Function TOOLGetErrorString Lib "pcxtl2np.dll" (ByVal PmError As Short, ByVal PmSizeMax As Short, ByRef PmErrorString As Integer, ByRef PmCompleteString As Integer) As Integer
    ''' <summary>
    ''' Event information splits into pipe, direction, stream, the PmpwWhen kind and extra
    ''' parameters. The Ex form returns six extras instead of one.
    ''' </summary>
    Public Declare Function TOOLGetEventInfo Lib "pcxtl2np.dll" (ByVal PmhEvent As Integer, ByRef PmpptPipeHandle As Integer, ByRef PmpwInOut As Short, ByRef PmpstStreamHandle As Integer, ByRef PmpwWhen As Short, ByRef PmpdwExtraParam As Integer) As Integer
    Public Declare Function TOOLGetEventInfoEx Lib "pcxtl2np.dll" (ByVal PmhEvent As Integer, ByRef PmpptPipeHandle As Integer, ByRef PmpwInOut As Short, ByRef PmpstStreamHandle As Integer, ByRef PmpwWhen As Short, ByRef PmppatExtraParam1 As Integer, ByRef PmppatExtraParam2 As Integer, ByRef PmppatExtraParam3 As Integer, ByRef PmppatExtraParam4 As Integer, ByRef PmppatExtraParam5 As Integer, ByRef PmppatExtraParam6 As Integer) As Integer
    ''' <summary>
    ''' A logical board number gives the first input and output channel numbers.
    ''' </summary>
    Public Declare Function TOOLGetIONumbers Lib "pcxtl2np.dll" (ByVal PmdwLogicalNumber As Integer, ByRef PmpwFirstInputChannel As Short, ByRef PmpwFirstOutputChannel As Short) As Integer
    Public Declare Function TOOLGetInputInfoClockCapabilities Lib "pcxtl2np.dll" (ByVal PmwInputChannel As Short, ByVal PmdwClock As Integer, ByRef PmpbClockAvailable As Integer) As Integer
    Public Declare Function TOOLGetInputInfos Lib "pcxtl2np.dll" (ByVal PmwInputChannel As Short, ByRef PmpwEquipmentMask As Short) As Integer
    Public Declare Function TOOLGetInputInfosEx Lib "pcxtl2np.dll" (ByVal PmwInputChannel As Short, ByRef PmpdwEquipmentMask As Integer) As Integer
    ''' <summary>
    ''' This call returns a Short, so an error with bit 15 set arrives as a negative number.
    ''' ERROR_MASK and the other masks still read it correctly after widening.
    ''' </summary>
    Public Declare Function TOOLGetLastError Lib "pcxtl2np.dll" (ByVal PmbDisplayOnScreen As Integer, ByVal PmbWriteOnStderr As Integer) As Short
    ''' <summary>
    ''' The level features come back as Singles: maximum, offset, minimum variable gain and step.
    ''' </summary>
    Public Declare Function TOOLGetLevelFeatures Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByVal PmwLevelType As Short, ByRef PmpfMaxLevel As Single, ByRef PmpfOffsetGain As Single, ByRef PmpfMinVariableGain As Single, ByRef PmpfVariableGainStep As Single) As Integer
    Public Declare Function TOOLGetMaxInputLevel Lib "pcxtl2np.dll" (ByVal PmwInput As Short, ByRef PmpfLevel As Single) As Integer
    Public Declare Function TOOLGetMaxOutputLevel Lib "pcxtl2np.dll" (ByVal PmwOutput As Short, ByRef PmpfLevel As Single) As Integer
    Public Declare Function TOOLGetMonitor Lib "pcxtl2np.dll" (ByVal PmwInput As Short, ByRef PmpwMatchingOutput As Short, ByRef PmpwNotUsed As Short) As Integer
    Public Declare Function TOOLGetMsgInfo Lib "pcxtl2np.dll" (ByVal PmuMsg As Integer, ByVal PmlWParam As Integer, ByVal PmlLParam As Integer, ByRef PmpptPipeHandle As Integer, ByRef PmpwInOut As Short, ByRef PmpstStreamHandle As Integer, ByRef PmpwWhen As Short, ByRef PmpdwExtraParam As Integer) As Integer
    Public Declare Function TOOLGetMsgInfoEx Lib "pcxtl2np.dll" (ByVal PmuMsg As Integer, ByVal PmlWParam As Integer, ByVal PmlLParam As Integer, ByRef PmpptPipeHandle As Integer, ByRef PmpwInOut As Short, ByRef PmpstStreamHandle As Integer, ByRef PmpwWhen As Short, ByRef PmppatExtraParam1 As Integer, ByRef PmppatExtraParam2 As Integer, ByRef PmppatExtraParam3 As Integer, ByRef PmppatExtraParam4 As Integer, ByRef PmppatExtraParam5 As Integer, ByRef PmppatExtraParam6 As Integer) As Integer
    Public Declare Function TOOLGetOffsetInputLevel Lib "pcxtl2np.dll" (ByVal PmwInput As Short, ByRef PmpfLevel As Single) As Integer
    Public Declare Function TOOLGetOffsetOutputLevel Lib "pcxtl2np.dll" (ByVal PmwOutput As Short, ByRef PmpfLevel As Single) As Integer
    Public Declare Function TOOLGetOutputInfoClockCapabilities Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmdwClock As Integer, ByRef PmpbClockAvailable As Integer) As Integer
    Public Declare Function TOOLGetOutputInfos Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByRef PmpwEquipmentMask As Short) As Integer
    Public Declare Function TOOLGetOutputInfosEx Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByRef PmpdwEquipmentMask As Integer) As Integer
    ''' <summary>
    ''' The timecode comes back as hours, minutes, seconds and frame. The Ex form also returns raw
    ''' timecode and pipe time, each as a low and a high Integer.
    ''' </summary>
    Public Declare Function TOOLGetTimeCode Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByRef PmpwHour As Short, ByRef PmpwMin As Short, ByRef PmpwSec As Short, ByRef PmpwFrame As Short) As Integer
    Public Declare Function TOOLGetTimeCodeEx Lib "pcxtl2np.dll" (ByVal PmwIOChannel As Short, ByVal PmwInOut As Short, ByRef PmpwHour As Short, ByRef PmpwMin As Short, ByRef PmpwSec As Short, ByRef PmpwFrame As Short, ByRef PmpdwLowRawTimeCode As Integer, ByRef PmpdwHiRawTimeCode As Integer, ByRef PmpdwLowPipeTime As Integer, ByRef PmpdwHiPipeTime As Integer) As Integer
    Public Declare Function TOOLGetTimeUnit Lib "pcxtl2np.dll" (ByRef PmpwTimeUnit As Short) As Integer
    ''' <summary>
    ''' The versions come back as Shorts. The Ex form takes a module selector and returns major,
    ''' minor, patch and build as Integers, to be compared field by field as with MIN_VERSION.
    ''' </summary>
    Public Declare Function TOOLGetVersions Lib "pcxtl2np.dll" (ByRef PmDriverVersion As Short, ByRef PmDriverRelease As Short, ByRef PmDriverState As Short, ByRef PmToolVersion As Short, ByRef PmToolRelease As Short, ByRef PmToolState As Short) As Integer
    Public Declare Function TOOLGetVersionsEx Lib "pcxtl2np.dll" (ByVal PmdwModule As Integer, ByRef PmpdwMajorVersion As Integer, ByRef PmpdwMinorVersion As Integer, ByRef PmpdwPatchLevel As Integer, ByRef PmpdwBuildNumber As Integer, ByRef PmstrFullFileName As Integer, ByRef PmpdwReserved1 As Integer, ByRef PmpdwReserved2 As Integer) As Integer
    ''' <summary>
    ''' The configuration handle created by TOOLGpioCreateConf is the Integer the other GPIO calls
    ''' accept as PmdwConfHandle, together with a board number.
    ''' </summary>
    Public Declare Function TOOLGpioAddToConf Lib "pcxtl2np.dll" (ByVal PmdwConfHandle As Integer, ByVal PmdwGpioNumber As Integer, ByVal PmdwGpioType As Integer) As Integer
    Public Declare Function TOOLGpioClose Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer) As Integer
    Public Declare Function TOOLGpioCreateConf Lib "pcxtl2np.dll" (ByVal PmdwGpioNumber As Integer, ByVal PmdwGpioType As Integer, ByRef PmpdwConfHandle As Integer) As Integer
    Public Declare Function TOOLGpioDeleteConf Lib "pcxtl2np.dll" (ByVal PmdwConfHandle As Integer) As Integer
    Public Declare Function TOOLGpioGetFeature Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwGpioNumber As Integer, ByRef PmpdwGpioType As Integer) As Integer
    Public Declare Function TOOLGpioOpen Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer) As Integer
    Public Declare Function TOOLGpioReadFromState Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer, ByVal PmdwGpioNumber As Integer, ByRef PmpdwValue As Integer) As Integer
    Public Declare Function TOOLGpioReadState Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer) As Integer
    Public Declare Function TOOLGpioWriteOutput Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer, ByVal PmdwGpioNumber As Integer, ByVal PmdwValue As Integer) As Integer
    Public Declare Function TOOLGpioWriteState Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer) As Integer
    Public Declare Function TOOLGpioWriteToState Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmdwConfHandle As Integer, ByVal PmdwGpioNumber As Integer, ByVal PmdwValue As Integer) As Integer
    ''' <summary>
    ''' Each count comes back through a ByRef Short.
    ''' </summary>
    Public Declare Function TOOLHowManyInputs Lib "pcxtl2np.dll" (ByRef PmpwNbInputs As Short) As Integer
    Public Declare Function TOOLHowManyOutputs Lib "pcxtl2np.dll" (ByRef PmpwNbOutputs As Short) As Integer
    Public Declare Function TOOLHowManyTotalInputs Lib "pcxtl2np.dll" (ByRef PmpwNbInputs As Short) As Integer
    Public Declare Function TOOLHowManyTotalOutputs Lib "pcxtl2np.dll" (ByRef PmpwNbOutputs As Short) As Integer
    ''' <summary>
    ''' Initialisation takes the API choice as an Integer Boolean and an ini file path. The Ex form
    ''' adds a VX flag word built from the VX_ flags above.
    ''' </summary>
    Public Declare Function TOOLInitialize Lib "pcxtl2np.dll" (ByVal PmbUseNewApi As Integer, ByVal PmszIniFileName As String) As Integer
    Public Declare Function TOOLInitializeEx Lib "pcxtl2np.dll" (ByVal PmbUseNewApi As Integer, ByVal PmszVPCXInitFileName As String, ByVal PmdwVXFlags As Integer, ByVal PmdwReserved1 As Integer, ByVal PmdwReserved2 As Integer, ByVal PmdwReserved3 As Integer, ByVal PmdwReserved4 As Integer, ByVal PmdwReserved5 As Integer, ByVal PmdwReserved6 As Integer) As Integer
    Public Declare Function TOOLIsNewApi Lib "pcxtl2np.dll" () As Integer
    Public Declare Function TOOLKillPublicApplication Lib "pcxtl2np.dll" (ByVal PmszAppName As String, ByVal PmhWindowHandle As Integer) As Integer
    Public Declare Function TOOLListAddBoard Lib "pcxtl2np.dll" (ByVal PmdwList As Integer, ByVal PmdwBoardLogicalNumber As Integer) As Integer
    Public Declare Function TOOLListAddPipe Lib "pcxtl2np.dll" (ByVal PmdwList As Integer, ByVal PmphPipeToAdd As Integer) As Integer
    ''' <summary>
    ''' TOOLListCreate writes the new list into a ByRef Integer. TOOLListDestroy also takes the list
    ''' ByRef, so the native side can write to the caller's variable. The add, remove and query
    ''' calls take the list by value.
    ''' </summary>
    Public Declare Function TOOLListCreate Lib "pcxtl2np.dll" (ByRef PmpdwList As Integer) As Integer
    Public Declare Function TOOLListDestroy Lib "pcxtl2np.dll" (ByRef PmpdwList As Integer) As Integer
    Public Declare Function TOOLListIsEmpty Lib "pcxtl2np.dll" (ByVal PmdwList As Integer) As Integer
    Public Declare Function TOOLListIsPipeIn Lib "pcxtl2np.dll" (ByVal PmdwList As Integer, ByVal PmphPipeToFind As Integer) As Integer
    Public Declare Function TOOLListRemovePipe Lib "pcxtl2np.dll" (ByVal PmdwList As Integer, ByVal PmphPipeToRemove As Integer) As Integer
    ''' <summary>
    ''' Walking a list passes the previous pipe handle in and receives the next one through
    ''' PmpdwPipeHandle.
    ''' </summary>
    Public Declare Function TOOLListToPipe Lib "pcxtl2np.dll" (ByVal PdwList As Integer, ByVal PmdwPrevPipeHandle As Integer, ByRef PmpdwPipeHandle As Integer) As Integer
    ''' <summary>
    ''' Detected boards are walked the same way, by passing the previous index and receiving the
    ''' next.
    ''' </summary>
    Public Declare Function TOOLNCXGetDetectedBoard Lib "pcxtl2np.dll" (ByVal PmdwPrevDetectedIndex As Integer, ByRef PmpdwDetectedIndex As Integer, ByVal PmszEthernetAdress As String, ByRef PmpwBoardType As Short, ByRef PmpdwlDate As Integer, ByRef PmpdwTotalDetectedBoard As Integer) As Integer
    Public Declare Function TOOLNCXGetServiceSubscribed Lib "pcxtl2np.dll" (ByRef PmpdwServiceMask As Integer, ByRef PmpReserved1 As Integer) As Integer
    Public Declare Function TOOLNCXIniFileUpdateBegin Lib "pcxtl2np.dll" (ByRef PmpIniFileUpdateInfo As Integer) As Integer
    Public Declare Function TOOLNCXIniFileUpdateEnd Lib "pcxtl2np.dll" (ByRef PmpIniFileUpdateInfo As Integer) As Integer
    Public Declare Function TOOLNCXSubscribeToService Lib "pcxtl2np.dll" (ByVal PmdwServiceMask As Integer, ByRef PmReserved1 As Integer) As Integer
    Public Declare Function TOOLNCXUnSubscribeToService Lib "pcxtl2np.dll" (ByVal PmdwServiceMask As Integer, ByRef PmReserved1 As Integer) As Integer
    ''' <summary>
    ''' Offline operations are driven by the offline handle from the conversion, extraction and
    ''' linking calls. Progress comes back as a Short percent, or as a Single in the Ex form.
    ''' </summary>
    Public Declare Function TOOLOfflineAbortOperation Lib "pcxtl2np.dll" (ByVal PmotOfflineHandle As Integer) As Integer
    Public Declare Function TOOLOfflineCancelChannel Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short) As Integer
    Public Declare Function TOOLOfflineGetProgress Lib "pcxtl2np.dll" (ByVal PmotOfflineHandle As Integer, ByRef PmpwPercent As Short) As Integer
    Public Declare Function TOOLOfflineGetProgressEx Lib "pcxtl2np.dll" (ByVal PmotOfflineHandle As Integer, ByRef PmfdPercent As Single) As Integer
    Public Declare Function TOOLOfflineLinkPipes Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmptPipeInHandle As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    Public Declare Function TOOLOfflineRecordEnergy Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszEnergyFileName As String, ByVal PmdResolution As Integer, ByVal PmwFormat As Short) As Integer
    Public Declare Function TOOLOfflineReserveChannel Lib "pcxtl2np.dll" (ByRef PmpwOutputChannel As Short) As Integer
    Public Declare Function TOOLOfflineResumeOperation Lib "pcxtl2np.dll" (ByVal PmotOfflineHandle As Integer) As Integer
    Public Declare Function TOOLOfflineSetAncillaryData Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmwAncillaryData As Short) As Integer
    Public Declare Function TOOLOfflineSetRecordBWF Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszDescription As String, ByVal PmszDetails As String, ByVal PmszOriginator As String, ByVal PmszOriginatorReference As String) As Integer
    Public Declare Function TOOLOfflineSetRecordID3 Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmdwKeepID3Info As Integer, ByVal PmdwID3v2BufferSize As Integer, ByVal PmszID3v2Buffer As String, ByVal PmdwIS3LyricsBufferSize As Integer, ByVal PmszID3LyricsBuffer As String, ByVal PmdwID3v1BufferSize As Integer, ByVal PmszID3v1Buffer As String) As Integer
    Public Declare Function TOOLOfflineSetSourceFormat Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmwMode As Short, ByVal PmwCompression As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmbUsePatchedLevels As Integer, ByVal PmbPaddingBit As Integer, ByVal PmbHomogeneous As Integer, ByVal PmdwFrequency As Integer) As Integer
    Public Declare Function TOOLOfflineSetSourceFormatEx Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmwMode As Short, ByVal PmwExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmbUsePatchedLevels As Integer, ByVal PmbPaddingBit As Integer, ByVal PmbHomogeneous As Integer, ByVal PmdwFrequency As Integer) As Integer
    Public Declare Function TOOLOfflineSetUserChunk Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszUserChunkID As String, ByVal PmdwUserChunkSize As Integer, ByVal PmbKeepUnknownChunks As Integer) As Integer
    Public Declare Function TOOLOfflineSuspendOperation Lib "pcxtl2np.dll" (ByVal PmotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' The pipe calls take either a single pipe handle or a list, as their parameter names show.
    ''' Where both an out list and an in list appear, both directions are passed at once.
    ''' </summary>
    Public Declare Function TOOLPipeChangeMonitoringSource Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmptPipeInHandle As Integer) As Integer
    Public Declare Function TOOLPipeDefineAnalogInput Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmwDataSource As Short) As Integer
    Public Declare Function TOOLPipeDefineAnalogInputEx Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmwDataSource As Short, ByVal PmwADProperties As Short, ByVal PmwReserved1 As Short, ByVal PmwReserved2 As Short) As Integer
    Public Declare Function TOOLPipeDefineDigitalInput Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmwDataSource As Short) As Integer
    Public Declare Function TOOLPipeDefineDigitalOutput Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmwPublic As Short) As Integer
    Public Declare Function TOOLPipeDefineDigitalOutputEx Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmwValidationMask As Short, ByVal PmwUer As Short, ByVal PmwUerExtra As Short, ByVal PmwBackward As Short, ByVal PmwMPEG As Short, ByVal PmwReserved1 As Short, ByVal PmwReserved2 As Short) As Integer
    Public Declare Function TOOLPipeGetClock Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByRef PmpwClockType As Short, ByRef PmpbClockPresent As Integer, ByRef PmpdwClockValue As Integer) As Integer
    Public Declare Function TOOLPipeGetEqualization Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpwBand1FilterType As Short, ByRef PmpdwBand1Frequency As Integer, ByRef PmpfBand1Gain As Single, ByRef PmpfBand1QFactor As Single, ByRef PmpwBand2FilterType As Short, ByRef PmpdwBand2Frequency As Integer, ByRef PmpfBand2Gain As Single, ByRef PmpfBand2QFactor As Single, ByRef PmpwBand3FilterType As Short, ByRef PmpdwBand3Frequency As Integer, ByRef PmpfBand3Gain As Single, ByRef PmpfBand3QFactor As Single) As Integer
    ''' <summary>
    ''' Positions come in two 32-bit halves. The 64-bit value is (CLng(hi) &lt;&lt; 32) Or
    ''' (CLng(low) And &amp;HFFFFFFFFL). A low of -1 with a high of 0 gives 4294967295, not -1.
    ''' </summary>
    Public Declare Function TOOLPipeGetInfo Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByRef PmpfVuMeterLeft As Single, ByRef PmpfVuMeterRight As Single, ByRef PmpfPeakMeterLeft As Single, ByRef PmpfPeakMeterRight As Single, ByRef PmpwStatus As Short, ByRef PmpwMode As Short, ByRef PmpwNbStream As Short, ByRef PmpdwLowPosition As Integer, ByRef PmpdwHiPosition As Integer) As Integer
    Public Declare Function TOOLPipeGetLevel Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmwLevelType As Short, ByRef PmpfLeftValue As Single, ByRef PmpfRightValue As Single) As Integer
    Public Declare Function TOOLPipeGetLevelEx Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmwLevelType As Short, ByVal PmdwNbStruct As Integer, ByRef PmpplPipeLevelArray As Integer) As Integer
    Public Declare Function TOOLPipeGetLimiterCompressor Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByRef PmpbEnableEffect As Integer, ByRef PmpfNoiseThreshold As Single, ByRef PmpfCompressionThreshold As Single, ByRef PmpfCompressionRatio As Single, ByRef PmpfOutputGain As Single) As Integer
    Public Declare Function TOOLPipeGetMaximize Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpfGain As Single, ByRef PmpfThreshold As Single, ByRef PmpfRelease As Single) As Integer
    Public Declare Function TOOLPipeGetMaximizer Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpfGain As Single, ByRef PmpfThreshold As Single, ByRef PmpfRelease As Single) As Integer
    Public Declare Function TOOLPipeGetMonitoringLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpfLevel As Single) As Integer
    Public Declare Function TOOLPipeGetMonitoringMute Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpbMuteOn As Integer) As Integer
    Public Declare Function TOOLPipeGetMute Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpbMuteOn As Integer) As Integer
    Public Declare Function TOOLPipeGetMuteEx Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByRef PmpbMuteOn As Integer, ByRef PmpbMuteMicInOn As Integer) As Integer
    Public Declare Function TOOLPipeGetPosition Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByRef PmpdwLowPosition As Integer, ByRef PmpdwHiPosition As Integer) As Integer
    Public Declare Function TOOLPipeGetSpeed Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpfSpeed As Single) As Integer
    Public Declare Function TOOLPipeGetStatus Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByRef PmpwStatus As Short) As Integer
    Public Declare Function TOOLPipeGetStretch Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByRef PmpfStretch As Single) As Integer
    Public Declare Function TOOLPipeGetVuMeter Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByRef PmpfVuMeterLeft As Single, ByRef PmpfVuMeterRight As Single, ByRef PmpfPeakMeterLeft As Single, ByRef PmpfPeakMeterRight As Single) As Integer
    Public Declare Function TOOLPipeGetVuMeterEx Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmdwNbStruct As Integer, ByRef PmppvixPipeVuMeterArray As Integer) As Integer
    ''' <summary>
    ''' PmbPause is an Integer Boolean.
    ''' </summary>
    Public Declare Function TOOLPipePause Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer, ByVal PmbPause As Integer) As Integer
    Public Declare Function TOOLPipeScrubFile Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmszFileName As String, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmdwInitialPos As Integer, ByVal PmfInitialSpeed As Single) As Integer
    Public Declare Function TOOLPipeScrubFileEx Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmszFileName As String, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmdwInitialPos As Integer, ByVal PmfInitialSpeed As Single, ByRef PmphFileHandle As Integer) As Integer
    ''' <summary>
    ''' Clock selection takes a clock code as an Integer. The Ex form adds a board and a digital
    ''' input number and works on out and in lists together.
    ''' </summary>
    Public Declare Function TOOLPipeSetClock Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmdwClock As Integer) As Integer
    Public Declare Function TOOLPipeSetClockEx Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer, ByVal PmdwClock As Integer, ByVal PmdwBoard As Integer, ByVal PmwDigitalInputNumber As Short) As Integer
    Public Declare Function TOOLPipeSetEqualization Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmwBand1FilterType As Short, ByVal PmdwBand1Frequency As Integer, ByVal PmfBand1Gain As Single, ByVal PmfBand1QFactor As Single, ByVal PmwBand2FilterType As Short, ByVal PmdwBand2Frequency As Integer, ByVal PmfBand2Gain As Single, ByVal PmfBand2QFactor As Single, ByVal PmwBand3FilterType As Short, ByVal PmdwBand3Frequency As Integer, ByVal PmfBand3Gain As Single, ByVal PmfBand3QFactor As Single) As Integer
    Public Declare Function TOOLPipeSetExternalEffect Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmcAction As Byte, ByRef PmClsidStr As Integer, ByRef PmRefidStr As Integer, ByVal PmwOrder As Short, ByRef PmInterface As Integer) As Integer
    ''' <summary>
    ''' Levels are two Singles for the left and right sides, with PmwLevelType choosing which level.
    ''' The Ex form passes the first element of an array ByRef together with a count.
    ''' </summary>
    Public Declare Function TOOLPipeSetLevel Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmwLevelType As Short, ByVal PmfLeftValue As Single, ByVal PmfRightValue As Single) As Integer
    Public Declare Function TOOLPipeSetLevelEx Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmwLevelType As Short, ByVal PmdwNbStruct As Integer, ByRef PmpplPipeLevelArray As Integer) As Integer
    Public Declare Function TOOLPipeSetLimiterCompressor Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmbEnableEffect As Integer, ByVal PmfNoiseThreshold As Single, ByVal PmfCompressionThreshold As Single, ByVal PmfCompressionRatio As Single, ByVal PmfOutputGain As Single) As Integer
    Public Declare Function TOOLPipeSetMaximize Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmfGain As Single, ByVal PmfThreshold As Single, ByVal PmfRelease As Single) As Integer
    Public Declare Function TOOLPipeSetMaximizer Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmfGain As Single, ByVal PmfThreshold As Single, ByVal PmfRelease As Single) As Integer
    Public Declare Function TOOLPipeSetMonitoringLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmfLevel As Single) As Integer
    Public Declare Function TOOLPipeSetMonitoringMute Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmbMuteOn As Integer) As Integer
    Public Declare Function TOOLPipeSetMute Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmbMuteOn As Integer) As Integer
    Public Declare Function TOOLPipeSetMuteEx Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmbMuteOn As Integer, ByVal PmbMuteMicInOn As Integer) As Integer
    Public Declare Function TOOLPipeSetSpeed Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmfSpeed As Single) As Integer
    Public Declare Function TOOLPipeSetStretch Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmfStretch As Single) As Integer
    ''' <summary>
    ''' Start and stop each take an output list and an input list, so both directions can be driven
    ''' in one call.
    ''' </summary>
    Public Declare Function TOOLPipeStart Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer) As Integer
    Public Declare Function TOOLPipeStop Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer) As Integer
    Public Declare Function TOOLPitchShift Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmszTargetFileName As String, ByVal PmfVariations As Single, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer) As Integer
    Public Declare Function TOOLPitchShiftEx Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmszTargetFileName As String, ByVal PmfVariations As Single, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' The loop change reads and writes the file handle and the loop count through ByRef arguments.
    ''' </summary>
    Public Declare Function TOOLPlayChangeLoop Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmphFileHandle As Integer, ByRef PmplLoopCount As Integer) As Integer
    ''' <summary>
    ''' The start offset is split into low and high Integers. PmiLoopFlag is a Short that can take
    ''' INFINITE_LOOP (-1) or NO_LOOP (0).
    ''' </summary>
    Public Declare Function TOOLPlayFile Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszFileName As String, ByVal PmwStartCondition As Short, ByVal PmstReference As Integer, ByVal PmdwLowOffsetInReference As Integer, ByVal PmdwHiOffsetInReference As Integer, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwLoopPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmiLoopFlag As Short, ByVal PmdwFadeInDuration As Integer, ByVal PmdwFadeOutDuration As Integer, ByVal PmfFileLevel As Single, ByVal PmwCurb As Short) As Integer
    Public Declare Function TOOLPlayFileEx Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszFileName As String, ByVal PmwStartCondition As Short, ByVal PmstReference As Integer, ByVal PmdwLowOffsetInReference As Integer, ByVal PmdwHiOffsetInReference As Integer, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwLoopPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmiLoopFlag As Short, ByVal PmdwFadeInDuration As Integer, ByVal PmdwFadeOutDuration As Integer, ByVal PmfFileLevel As Single, ByVal PmwCurb As Short, ByRef PmphFileHandle As Integer) As Integer
    Public Declare Function TOOLPlayFileRecording Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszFileName As String, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmfFileLevel As Single) As Integer
    Public Declare Function TOOLPlayFileRecordingEx Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszFileName As String, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmfFileLevel As Single, ByRef PmphFileHandle As Integer) As Integer
    ''' <summary>
    ''' Passing the first element of each array ByRef hands the native side that element's address.
    ''' PmwPointsNb gives the number of points, and the three arrays hold one entry per point.
    ''' </summary>
    Public Declare Function TOOLPlayFileWithLevels Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszFileName As String, ByVal PmwStartCondition As Short, ByVal PmstReference As Integer, ByVal PmdwLowOffsetInReference As Integer, ByVal PmdwHiOffsetInReference As Integer, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmiLoopFlag As Short, ByVal PmwPointsNb As Short, ByRef PmpdwStreamHours As Integer, ByRef PmpfLevels As Single, ByRef PmpwCurves As Short) As Integer
    Public Declare Function TOOLPlayFileWithLevelsEx Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszFileName As String, ByVal PmwStartCondition As Short, ByVal PmstReference As Integer, ByVal PmdwLowOffsetInReference As Integer, ByVal PmdwHiOffsetInReference As Integer, ByVal PmwTimeUnit As Short, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmiLoopFlag As Short, ByVal PmwPointsNb As Short, ByRef PmpdwStreamHours As Integer, ByRef PmpfLevels As Single, ByRef PmpwCurves As Short, ByRef PmphFileHandle As Integer) As Integer
    Public Declare Function TOOLPlayGetFrequencyChange Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmdwSourceFreq As Integer, ByRef PmpdwDestFreq As Integer) As Integer
    Public Declare Function TOOLPlaySetFrequencyChange Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmdwSourceFreq As Integer, ByVal PmdwDestFreq As Integer) As Integer
    Public Declare Function TOOLPreExtractBPM Lib "pcxtl2np.dll" (ByVal PmwOfflineChannel As Short, ByVal PmszAudioSourceFileName As String, ByVal PmszTargetWaveFileName As String, ByVal PmszTargetIBPMFileName As String, ByVal PmdwStartPos As Integer, ByVal PmdwEndPos As Integer, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' RCX file queries walk files by previous number. The string outputs are passed ByVal.
    ''' </summary>
    Public Declare Function TOOLRCXGetFileInfo Lib "pcxtl2np.dll" (ByVal PmrseiSlotEntryIndex As Integer, ByVal PmdwPrevFileNum As Integer, ByRef PmpdwFileNum As Integer, ByVal PmszFileName As String, ByVal PmszFileTitle As String, ByVal PmszDateCreation As String, ByRef PmpdwDuration As Integer, ByRef PmpdwSize As Integer, ByRef PmpwMode As Short, ByRef PmpwExtraStereo As Short, ByRef PmpwCompression As Short, ByRef PmpwFileType As Short, ByRef PmpwLayerEndian As Short, ByRef PmpwBitRate As Short, ByRef PmpwAncillaryData As Short, ByRef PmpwPaddingBit As Short, ByRef PmpdwFrequency As Integer, ByVal PmszTimeCodeStart As String) As Integer
    Public Declare Function TOOLRCXGetFileStr Lib "pcxtl2np.dll" (ByVal PmdwLogicalBoardNum As Integer, ByVal PmdwSlotNum As Integer, ByVal PmdwFileNum As Integer, ByVal PmpstrRcxFileName As Integer) As Integer
    Public Declare Function TOOLRCXGetFileSystemInfo Lib "pcxtl2np.dll" (ByVal PmdwLogicalBoardNum As Integer, ByVal PmdwSlotNum As Integer, ByRef PmprseiSlotEntryIndex As Integer, ByVal PmszSlotTitle As String, ByRef PmpdwFileCount As Integer) As Integer
    Public Declare Function TOOLRCXGetFlashCardState Lib "pcxtl2np.dll" (ByVal PmdwLogicalBoardNum As Integer, ByVal PmdwSlotNum As Integer, ByRef PmpdwFlashCardState As Integer) As Integer
    Public Declare Function TOOLRCXGetSlotCount Lib "pcxtl2np.dll" (ByVal PmdwLogicalBoardNum As Integer, ByRef PmpdwSlotCount As Integer) As Integer
    Public Declare Function TOOLRCXImportFile Lib "pcxtl2np.dll" (ByVal PmdwLogicalBoardNum As Integer, ByVal PmdwSlotNum As Integer, ByVal PmdwFileNum As Integer, ByVal PmszDestFileName As String, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer) As Integer
    ''' <summary>
    ''' Recording takes an input pipe and stream. The overwrite mode is one of the RECORD_MODE_
    ''' codes, and the Ex and threshold forms add an energy file or threshold settings.
    ''' </summary>
    Public Declare Function TOOLRecordEnergy Lib "pcxtl2np.dll" (ByVal PmptPipeInHandle As Integer, ByVal PmstStreamHandle As Integer, ByVal PmszEnergyFileName As String, ByVal PmdResolution As Integer, ByVal PmwFormat As Short) As Integer
    Public Declare Function TOOLRecordFile Lib "pcxtl2np.dll" (ByVal PmptPipeInHandle As Integer, ByVal PmstStreamHandle As Integer, ByVal PmszFileName As String, ByVal PmwOverWriteMode As Short, ByVal PmwStartCondition As Short, ByVal PmdwStartPosition As Integer, ByVal PmdwEndPos As Integer) As Integer
    Public Declare Function TOOLRecordFileEx Lib "pcxtl2np.dll" (ByVal PmptPipeInHandle As Integer, ByVal PmstStreamHandle As Integer, ByVal PmszFileName As String, ByVal PmwOverWriteMode As Short, ByVal PmwStartCondition As Short, ByVal PmdwStartPosition As Integer, ByVal PmdwEndPos As Integer, ByVal PmszEnergyFileName As String, ByVal PmdResolution As Integer, ByVal PmwFormat As Short) As Integer
    Public Declare Function TOOLRecordFileOnThreshold Lib "pcxtl2np.dll" (ByVal PmptPipeInHandle As Integer, ByVal PmstStreamHandle As Integer, ByVal PmszFileName As String, ByVal PmwOverWriteMode As Short, ByVal PmwStartCondition As Short, ByVal PmdwStartPosition As Integer, ByVal PmdwEndPos As Integer, ByVal PmdwPreRollDuration As Integer, ByVal PmfHiStartingThreshold As Single, ByVal PmdwStartingThresholdDuration As Integer, ByVal PmdwPostRollDuration As Integer, ByVal PmfLowEndingThreshold As Single, ByVal PmdwEndingThresholdDuration As Integer) As Integer
    ''' <summary>
    ''' Registration passes the main window handle, the name, public or private as a Short, and the
    ''' message used to ask for release.
    ''' </summary>
    Public Declare Function TOOLRegister Lib "pcxtl2np.dll" (ByVal PmhAppMainWnd As Integer, ByVal PmszAppName As String, ByVal PmwPublicPrivate As Short, ByVal PmuAskFreeMsg As Integer) As Integer
    Public Declare Function TOOLReleasePipe Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer) As Integer
    ''' <summary>
    ''' Serial port calls identify a board and a port index. Read and write pass the first byte of a
    ''' buffer ByRef with the length, and in Read the length is ByRef as well.
    ''' </summary>
    Public Declare Function TOOLRs232Close Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmComNumber As Integer) As Integer
    Public Declare Function TOOLRs232Open Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmComNumber As Integer, ByVal PmdwBaudValue As Integer, ByVal PmwParity As Short, ByVal PmwDataBitsValue As Short, ByVal PmwStopBitsValue As Short, ByVal PmwControlFlow As Short, ByVal PmwEndTimeOut As Short) As Integer
    Public Declare Function TOOLRs232OpenDefault Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmComNumber As Integer) As Integer
    Public Declare Function TOOLRs232Read Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmComNumber As Integer, ByRef PmpdwDataLength As Integer, ByRef PmpData As Byte) As Integer
    Public Declare Function TOOLRs232Write Lib "pcxtl2np.dll" (ByVal PmdwBoard As Integer, ByVal PmComNumber As Integer, ByVal PmdwDataLength As Integer, ByRef PmpData As Byte) As Integer
    ''' <summary>
    ''' Notification is set per pipe list, direction and stream mask. The Event form signals a
    ''' handle, the Msg forms post a message, and the HWnd forms add a target window. The Ex forms
    ''' pass six ByRef extras.
    ''' </summary>
    Public Declare Function TOOLSetEventNotify Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmwWhen As Short, ByVal PmdwExtraParam As Integer, ByVal PmhEvent As Integer) As Integer
    Public Declare Function TOOLSetEventNotifyEx Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmwWhen As Short, ByRef PmpatExtraParam1 As Integer, ByRef PmpatExtraParam2 As Integer, ByRef PmpatExtraParam3 As Integer, ByRef PmpatExtraParam4 As Integer, ByRef PmpatExtraParam5 As Integer, ByRef PmpatExtraParam6 As Integer, ByVal PmhEvent As Integer) As Integer
    Public Declare Function TOOLSetFileDll Lib "pcxtl2np.dll" (ByVal PmFullPathName As Integer) As Integer
    Public Declare Function TOOLSetFileParam Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByVal PmhFileHandle As Integer, ByVal PmwUnit As Short, ByVal PmdwParamId As Integer, ByRef PmpParamValue1 As Integer, ByRef PmpParamValue2 As Integer, ByRef PmpParamValue3 As Integer, ByRef PmpParamValue4 As Integer) As Integer
    Public Declare Function TOOLSetInMicParameter Lib "pcxtl2np.dll" (ByVal PmwInputChannel As Short, ByVal PmdwMicParameter As Integer, ByVal PmdwValue As Integer) As Integer
    Public Declare Function TOOLSetMsgNotify Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmwWhen As Short, ByVal PmdwExtraParam As Integer, ByVal PmuMsg As Integer) As Integer
    Public Declare Function TOOLSetMsgNotifyEx Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmwWhen As Short, ByRef PmpatExtraParam1 As Integer, ByRef PmpatExtraParam2 As Integer, ByRef PmpatExtraParam3 As Integer, ByRef PmpatExtraParam4 As Integer, ByRef PmpatExtraParam5 As Integer, ByRef PmpatExtraParam6 As Integer, ByVal PmuMsg As Integer) As Integer
    Public Declare Function TOOLSetMsgNotifyHWnd Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmwWhen As Short, ByVal PmdwExtraParam As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer) As Integer
    Public Declare Function TOOLSetMsgNotifyHWndEx Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmwWhen As Short, ByRef PmpatExtraParam1 As Integer, ByRef PmpatExtraParam2 As Integer, ByRef PmpatExtraParam3 As Integer, ByRef PmpatExtraParam4 As Integer, ByRef PmpatExtraParam5 As Integer, ByRef PmpatExtraParam6 As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer) As Integer
    Public Declare Function TOOLSetOEMAuthorizationDll Lib "pcxtl2np.dll" (ByVal PmdwOemId As Integer, ByVal PmszFullPathName As String) As Integer
    Public Declare Function TOOLSetPath Lib "pcxtl2np.dll" (ByVal PmszPath As String) As Integer
    ''' <summary>
    ''' The time unit is passed as a Short code.
    ''' </summary>
    Public Declare Function TOOLSetTimeUnit Lib "pcxtl2np.dll" (ByVal PmwTimeUnit As Short) As Integer
    Public Declare Function TOOLSetVideoFrameUnit Lib "pcxtl2np.dll" (ByVal PmwNbFrameBySec As Short, ByVal PmbDropFrame As Integer) As Integer
    ''' <summary>
    ''' The setup parameters are a pair of Integers, read together or written together.
    ''' </summary>
    Public Declare Function TOOLSetupGetParameters Lib "pcxtl2np.dll" (ByRef PmpdwParam1 As Integer, ByRef PmpdwParam2 As Integer) As Integer
    Public Declare Function TOOLSetupSetParameters Lib "pcxtl2np.dll" (ByVal PmdwParam1 As Integer, ByVal PmdwParam2 As Integer) As Integer
    Public Declare Function TOOLShowPropertyPage Lib "pcxtl2np.dll" (ByRef PmInterface As Integer) As Integer
    ''' <summary>
    ''' Stream getters take a pipe handle and a stream handle and return Singles or Integers through
    ''' ByRef.
    ''' </summary>
    Public Declare Function TOOLStreamGetBPM Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmpfBPM As Single) As Integer
    Public Declare Function TOOLStreamGetDigitalLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmpfValue As Single) As Integer
    Public Declare Function TOOLStreamGetEqualization Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByVal PmdwEqualizationType As Integer, ByRef PmpfBass As Single, ByRef PmpfMedium As Single, ByRef PmpfTreble As Single) As Integer
    Public Declare Function TOOLStreamGetFileLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmpfValue As Single) As Integer
    Public Declare Function TOOLStreamGetFileListInfo Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByRef PmpwNbFileFinished As Short, ByRef PmpwNbFileToManage As Short, ByRef PmpdwFullRemainingTime As Integer) As Integer
    Public Declare Function TOOLStreamGetInfo Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByRef PmpdwElapse As Integer, ByRef PmpdwRemain As Integer, ByVal PmszFileName As String, ByRef PmpbLooping As Integer) As Integer
    ''' <summary>
    ''' The Ex form returns stream state, positions, loop counts, fade times and cache state through
    ''' ByRef Integers and Shorts, and takes the file handle and time unit by value.
    ''' </summary>
    Public Declare Function TOOLStreamGetInfoEx Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByVal PmhFileHandle As Integer, ByVal PmwTimeUnit As Short, ByRef PmpdwStreamMode As Integer, ByRef PmpwSoundNbChannel As Short, ByRef PmpdwSoundChannelMask As Integer, ByRef PmpdwElapse As Integer, ByRef PmpdwRemain As Integer, ByVal PmszFileName As String, ByRef PmpdwStartPos As Integer, ByRef PmpdwLoopPos As Integer, ByRef PmpdwEndPos As Integer, ByRef PmpiNbLoop As Short, ByRef PmpdwFadeInDuration As Integer, ByRef PmpdwFadeOutDuration As Integer, ByRef PmpbCurvOn As Integer, ByRef PmpbUseHost As Integer, ByRef PmpiNbRemainingLoop As Short, ByRef PmpdwlTotalPlayed As Integer, ByRef PmpdwlTotalToPlay As Integer, ByRef PmpdwlTotalSended As Integer, ByRef PmpdwlTotalToSend As Integer, ByRef PmpbIsUsingCacheLoop As Integer, ByRef PmpbIsCacheLoopComplete As Integer, ByRef PmpdwlTotalInCacheLoop As Integer, ByRef PmpbIsCacheStartComplete As Integer, ByRef PmpdwlTotalInCacheStart As Integer, ByRef PmpdwlTotalCacheSize As Integer, ByRef PmphRefFileHandle As Integer, ByRef PmpdwlRefFileTime As Integer, ByRef PmphNextFileHandle As Integer, ByRef PmpbIsCurrentFile As Integer, ByRef PmphCurrentFileHandle As Integer) As Integer
    Public Declare Function TOOLStreamGetMpegEqualization Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmpfBass As Single, ByRef PmpfMedium As Single, ByRef PmpfTreble As Single) As Integer
    Public Declare Function TOOLStreamGetMute Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmpbMuteOn As Integer) As Integer
    Public Declare Function TOOLStreamGetPanLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutHandle As Integer, ByVal PmstStreamHandle As Integer, ByRef PmpfLeftToLeft As Single, ByRef PmpfLeftToRight As Single, ByRef PmpfRightToLeft As Single, ByRef PmpfRightToRight As Single) As Integer
    Public Declare Function TOOLStreamGetParameters Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByVal PmdwParamId As Integer, ByRef PmpdwParamValue As Integer) As Integer
    Public Declare Function TOOLStreamGetPosition Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByRef PmpdwElapse As Integer, ByRef PmpdwRemain As Integer) As Integer
    Public Declare Function TOOLStreamGetPositionEx Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByRef PmpdwElapse As Integer, ByRef PmpdwRemain As Integer, ByRef PmpdwlStreamSamplePosition As Integer) As Integer
    Public Declare Function TOOLStreamGetStatus Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByRef PmpwStatus As Short) As Integer
    Public Declare Function TOOLStreamGetVuMeter Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByRef PmpfVuMeterLeft As Single, ByRef PmpfVuMeterRight As Single, ByRef PmpfPeakMeterLeft As Single, ByRef PmpfPeakMeterRight As Single, ByRef PmpbSaturMeterLeft As Integer, ByRef PmpbSaturMeterRight As Integer) As Integer
    Public Declare Function TOOLStreamGetVuMeterEx Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByVal PmdwNbStruct As Integer, ByRef PmpsvixStreamVuMeterArray As Integer) As Integer
    ''' <summary>
    ''' A level ramp takes a duration, an end level and a curve code.
    ''' </summary>
    Public Declare Function TOOLStreamGoToLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmdwDuration As Integer, ByVal PmfEndLevel As Single, ByVal PmwCurve As Short) As Integer
    ''' <summary>
    ''' Stream setters take an output list and a stream mask, with STREAM_1 to STREAM_8 ORed for
    ''' several streams at once.
    ''' </summary>
    Public Declare Function TOOLStreamPause Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmbPause As Integer) As Integer
    Public Declare Function TOOLStreamSetDigitalLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmfValue As Single) As Integer
    Public Declare Function TOOLStreamSetEqualization Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmdwEqualizationType As Integer, ByVal PmfBass As Single, ByVal PmfMedium As Single, ByVal PmfTreble As Single) As Integer
    Public Declare Function TOOLStreamSetExternalEffect Lib "pcxtl2np.dll" (ByVal PmptPipeList As Integer, ByVal PmwInOut As Short, ByVal PmstStreamMask As Integer, ByVal PmcAction As Byte, ByRef PmClsidStr As Integer, ByRef PmRefidStr As Integer, ByVal PmwOrder As Short, ByRef PmInterface As Integer) As Integer
    Public Declare Function TOOLStreamSetMpegEqualization Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmfBass As Single, ByVal PmfMedium As Single, ByVal PmfTreble As Single) As Integer
    Public Declare Function TOOLStreamSetMute Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmbMuteOn As Integer) As Integer
    Public Declare Function TOOLStreamSetPanLevel Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmfLeftToLeft As Single, ByVal PmfLeftToRight As Single, ByVal PmfRightToLeft As Single, ByVal PmfRightToRight As Single) As Integer
    Public Declare Function TOOLStreamSetParameters Lib "pcxtl2np.dll" (ByVal PmptPipeHandle As Integer, ByVal PmwInOut As Short, ByVal PmstStreamHandle As Integer, ByVal PmdwParamId As Integer, ByVal PmdwParamValue As Integer) As Integer
    ''' <summary>
    ''' The play and record formats are passed as Short fields. The record Ex form adds an extra
    ''' parameter word.
    ''' </summary>
    Public Declare Function TOOLStreamSetPlayFormat Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmstStreamMask As Integer, ByVal PmwMode As Short, ByVal PmwCompression As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmbUsePatchedLevels As Integer, ByVal PmbPaddingBit As Integer, ByVal PmbHomogeneous As Integer, ByVal PmdwFrequency As Integer) As Integer
    Public Declare Function TOOLStreamSetRecordBWF Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszDescription As String, ByVal PmszDetails As String, ByVal PmszOriginator As String, ByVal PmszOriginatorReference As String) As Integer
    Public Declare Function TOOLStreamSetRecordFormat Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmwAncillaryData As Short, ByVal PmbPaddingBit As Integer, ByVal PmdwFrequency As Integer) As Integer
    Public Declare Function TOOLStreamSetRecordFormatEx Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmExtraStereo As Short, ByVal PmwCompression As Short, ByVal PmwFileType As Short, ByVal PmwLayerEndian As Short, ByVal PmwBitRate As Short, ByVal PmwAncillaryData As Short, ByVal PmbPaddingBit As Integer, ByVal PmdwFrequency As Integer, ByVal PmdwExtraParam As Integer, ByVal PmdwReserved1 As Integer) As Integer
    Public Declare Function TOOLStreamSetRecordID3 Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmdwID3v2BufferSize As Integer, ByVal PmszID3v2Buffer As String, ByVal PmdwID3LyricsBufferSize As Integer, ByVal PmszID3LyricsBuffer As String, ByVal PmdwID3v1BufferSize As Integer, ByVal PmszID3v1Buffer As String) As Integer
    Public Declare Function TOOLStreamSetUserChunk Lib "pcxtl2np.dll" (ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmszUserChunkID As String, ByVal PmdwUserChunkSize As Integer) As Integer
    ''' <summary>
    ''' Stream start and stop take out and in lists plus a stream mask. Stop also takes a fade-out
    ''' duration.
    ''' </summary>
    Public Declare Function TOOLStreamStart Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer) As Integer
    Public Declare Function TOOLStreamStop Lib "pcxtl2np.dll" (ByVal PmptPipeOutList As Integer, ByVal PmptPipeInList As Integer, ByVal PmstStreamMask As Integer, ByVal PmdwFadeOutDuration As Integer) As Integer
    Public Declare Function TOOLStretch Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmszTargetFileName As String, ByVal PmfFactor As Single, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer) As Integer
    Public Declare Function TOOLStretchEx Lib "pcxtl2np.dll" (ByVal PmwOutputChannel As Short, ByVal PmszSourceFileName As String, ByVal PmszTargetFileName As String, ByVal PmfFactor As Single, ByVal PmhEvent As Integer, ByVal PmuMsg As Integer, ByVal PmhWindowHandle As Integer, ByRef PmpotOfflineHandle As Integer) As Integer
    ''' <summary>
    ''' BPM sync pairs a reference pipe and stream with a target pipe and stream. The final stretch
    ''' factor is a Single that can take the SYNC_ sentinels above.
    ''' </summary>
    Public Declare Function TOOLSyncOnBPM Lib "pcxtl2np.dll" (ByVal PmptRefPipeHandle As Integer, ByVal PmstRefStreamHandle As Integer, ByVal PmptSyncPipeHandle As Integer, ByVal PmstTargetStreamHandle As Integer, ByVal PmdwSyncDuration As Integer, ByVal PmfFinalStretchFactor As Single, ByVal PmdwReserved1 As Integer, ByVal PmdwReserved2 As Integer) As Integer
    ''' <summary>
    ''' Both teardown calls take no arguments.
    ''' </summary>
    Public Declare Function TOOLUnInitialize Lib "pcxtl2np.dll" () As Integer
    Public Declare Function TOOLUnregister Lib "pcxtl2np.dll" () As Integer

    ''' <summary>
    ''' LoadLibraryA takes an ANSI path and returns a module handle, or 0 on failure. FreeLibrary
    ''' returns non-zero on success, and GetLastError reports the thread's last Win32 error code.
    ''' </summary>
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer) As Integer
    Private Declare Function GetLastError Lib "kernel32" () As Integer

#End Region

End Module
End Namespace
