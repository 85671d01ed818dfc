''' <summary>
''' Type of items used by MyriadMediaEngine
''' </summary>
Public Enum MyriadItemTypes
    ''' <summary>
    '''     Missing item type
    ''' </summary>
    Empty = 0
    ''' <summary>
    '''     Fixed Time
    ''' </summary>
    <ComponentModel.Description("Absolute time")> AbsoluteTime = 1
    ''' <summary>
    '''     Media
    ''' </summary>
    <ComponentModel.Description("Basic Media item")> BasicMediaItem = 2
    ''' <summary>
    ''' Link and Advert carry no Description attribute, so a reflection lookup of
    ''' DescriptionAttribute finds none for them. The same holds for Empty, Hardware, ClockRule,
    ''' Song, Script, Command, AutoHook, Clock and Social.
    ''' </summary>
    Link = 3
    Advert = 4
    ''' <summary>
    '''     DataPool control
    ''' </summary>
    Hardware = 5
    ''' <summary>
    '''     Clock Rules
    ''' </summary>
    ClockRule = 6
    Song = 7
    Script = 8
    ''' <summary>
    ''' VoiceLink is 9. It shares a prefix with VoiceLink_EV (387) and VoiceLink_VT (388) further
    ''' down, but all three are distinct values.
    ''' </summary>
    <ComponentModel.Description("Voice link")> VoiceLink = 9
    ''' <summary>
    ''' Explicit values below 100 leave gaps: 10, 12 and 15 to 20 have no member. Converting such an
    ''' integer to this enum yields an unnamed value rather than an error.
    ''' </summary>
    Command = 11
    ''' <summary>
    '''     Split group control
    ''' </summary>
    <ComponentModel.Description("Split group")> SplitGroup = 13
    ''' <summary>
    '''     Split advert break control
    ''' </summary>
    <ComponentModel.Description("Split advert break")> SplitAdvert = 14
    AutoHook = 21
    ''' <summary>
    '''     Timed Interruption
    ''' </summary>
    <ComponentModel.Description("Soft time")> SoftTime = 25
    ''' <summary>
    '''     Reset time
    ''' </summary>
    <ComponentModel.Description("Reset time")> ResetTime = 31
    ''' <summary>
    '''     A range of items scheduled by clock rules
    ''' </summary>
    Clock = 32
    ''' <summary>
    ''' The three news members are consecutive (41 to 43), so a range test from NewsStory to
    ''' NewsBulletin covers exactly these three names.
    ''' </summary>
    <ComponentModel.Description("News story")> NewsStory = 41
    <ComponentModel.Description("News media item")> NewsMedia = 42
    <ComponentModel.Description("News bulletin")> NewsBulletin = 43
    ''' <summary>
    ''' For items that display text on screen while playing
    ''' </summary>
    ''' <remarks>Setrec only. Added at version 3.09</remarks>
    Social = 51
    ''' <summary>
    ''' Used to indicate when the next hour starts
    ''' </summary>
    ''' <remarks>Not an editable item</remarks>
    <ComponentModel.Description("Hour start")> HourStart = 98
    ' Types the database, scheduling and playout parts name: numbered from 100 in alphabetical order.
    AD = 100
    ''' <summary>
    ''' From AD (100) onward, each member is one more than the one before, ending at YellowFlash
    ''' (398): 299 names with no gaps. The alphabetical order ignores letter case, which is why
    ''' adAudio (101) sits between AD (100) and AdvertBreak (102).
    ''' </summary>
    adAudio = 101
    AdvertBreak = 102
    AdvertFolder = 103
    Advertisements = 104
    Advertising = 105
    AdvertisingChainMember = 106
    AdvertisingLink = 107
    AdvertisingSpot = 108
    AdvertMarker = 109
    Adverts = 110
    AdvertTrigger = 111
    All = 112
    Announcement = 113
    ''' <summary>
    ''' The values follow sorted position, so adding a name anywhere but the end would renumber
    ''' every later member. Integers stored before such a change would then map to different names.
    ''' </summary>
    Any = 114
    AsRunMarker = 115
    Audio = 116
    AudioBreak = 117
    AudioCart = 118
    AudioClock = 119
    AudioImport = 120
    AudioInterrupt = 121
    AudioPassivePick = 122
    AudioSpeedUp = 123
    AudioSweeper = 124
    Audioverlay = 125
    AutoTrim = 126
    AVFile = 127
    BackAnnounce = 128
    Backsell = 129
    Bed = 130
    BlankSpot = 131
    Bookend = 132
    Bookmark = 133
    Break = 134
    Bulletins = 135
    BuzzerLed = 136
    Calculated = 137
    Cart = 138
    CartControlItem = 139
    CartItem = 140
    CartPlay = 141
    CartridgeVO = 142
    Category = 143
    ChartLive = 144
    ChildClockedMediaItem = 145
    ClockHook = 146
    ClockInClock = 147
    ColourItem = 148
    CommandItem = 149
    Comment = 150
    Commercial = 151
    CommercialBreak = 152
    CommercialGroup = 153
    Commercials = 154
    Complex = 155
    ComputerizedSong = 156
    ControlStart = 157
    Credit = 158
    CrossFade = 159
    CrossfadeLink = 160
    ''' <summary>
    ''' Ctrl_Caller (161) falls between CrossfadeLink and CustomItem because "ct" sorts before "cu".
    ''' Its underscore comes too late in the name to affect its place.
    ''' </summary>
    Ctrl_Caller = 161
    CustomItem = 162
    DirectorySplit = 163
    DirectToDatabaseBed = 164
    DT_HybridSong = 165
    Element = 166
    EndBreak = 167
    EndOfHour = 168
    ''' <summary>
    ''' Event and Goto are bracketed because both are Visual Basic keywords. The brackets are not
    ''' part of the name, so ToString gives Event and Goto.
    ''' </summary>
    [Event] = 169
    EventItem = 170
    Events = 171
    EventStartTrigger = 172
    Exception = 173
    Execute = 174
    Extended_Item_Advisory = 175
    Extended_Item_Comment = 176
    Extended_Item_Live_Event = 177
    Extended_Item_Note = 178
    Extended_Item_Secondary_Event = 179
    ExternalGallery = 180
    ExtraMusic = 181
    FadeOutOfMusic = 182
    Fill = 183
    FixedTime = 184
    FloatList = 185
    Format = 186
    Gap = 187
    GenericItem = 188
    GenericTextItem = 189
    [Goto] = 190
    GpLinkIn = 191
    GreenFlash = 192
    Group = 193
    GroupItem = 194
    HardwareLine = 195
    HitMarker = 196
    HookGraphicTimer = 197
    Hour = 198
    HourEnd = 199
    HourMarker = 200
    HourStartItem = 201
    HourStartItemNewsAsText = 202
    HTTPItem = 203
    IDCards = 204
    Ident = 205
    Image = 206
    ImportedLogItem = 207
    IndexThreadSeparatorItem = 208
    Information = 209
    InternalLink = 210
    Interruption = 211
    Interstitials = 212
    Interview = 213
    Invalid = 214
    Item = 215
    ItemGroup = 216
    Jingle = 217
    JingleBoth = 218
    Jingles = 219
    JingleUndergram = 220
    JumpStartPlay = 221
    LibraryItem = 222
    LibraryMusic = 223
    Line = 224
    Liner = 225
    LineState = 226
    LinkCategory = 227
    Linked_Item_Command = 228
    Linked_Item_Live_Event = 229
    Linked_Item_Network_Story = 230
    Linked_Item_Split = 231
    LinkItem = 232
    Links = 233
    LinkToAnotherDatabase = 234
    Live = 235
    LiveAssist = 236
    LiveEvent = 237
    LiveEventEnd = 238
    LiveEventStart = 239
    LiveLink = 240
    Log = 241
    Logo = 242
    Macro = 243
    MailboxQuestion = 244
    Main = 245
    ManualCartWall = 246
    Mark = 247
    Marker = 248
    MaroonFlash = 249
    Media = 250
    MediaSegment = 251
    Message = 252
    Mic = 253
    MicBreak = 254
    Microphone = 255
    Missing = 256
    Mix = 257
    MONITOR = 258
    Movement = 259
    Music = 260
    MusicLibrary = 261
    MusicSlot = 262
    MusicStems = 263
    MusicTrack = 264
    MusicWeb = 265
    Myriad = 266
    MyriadMediaItem = 267
    MyriadPlugin = 268
    NabPlay = 269
    NetStreamMediaItem = 270
    NetsyncItem = 271
    Network = 272
    NetworkAdvertBreak = 273
    NetworkItem = 274
    NetworkSplitGroup = 275
    News = 276
    NewsBreak = 277
    NewsWeb = 278
    ''' <summary>
    ''' None is 279, not 0. The zero value, and so the default of an unset variable of this type, is
    ''' Empty.
    ''' </summary>
    None = 279
    NonStop = 280
    NonStopMix = 281
    NOTATION = 282
    NotAvailable = 283
    Note = 284
    ''' <summary>
    ''' NullValue, Missing, Undefined, Unknown and UnknownOrNoItem are separate nonzero values, and
    ''' none of them equals Empty. Each must be tested by name.
    ''' </summary>
    NullValue = 285
    Other = 286
    OtherNonMusic = 287
    OutsideEvent = 288
    PartnerGroup = 289
    PatronDataUpdate = 290
    phoneitem = 291
    Phono = 292
    Picture = 293
    Played = 294
    Playlist = 295
    PlaylistAudio = 296
    PodcastEnd = 297
    PodcastSegue = 298
    PodcastStart = 299
    Position = 300
    PostSocialMedia = 301
    Prayertime = 302
    Presenter = 303
    ProgramElement = 304
    ProgrammeChapter = 305
    ProgrammeMarker = 306
    ProgrammeStart = 307
    ProgramName = 308
    Promo = 309
    RadioGroupAt = 310
    RadioGroupDown = 311
    RadioShow = 312
    Reading = 313
    Record = 314
    RefreshItem = 315
    SatLineEvent = 316
    Section = 317
    SectionSpecific = 318
    Segue = 319
    ''' <summary>
    ''' Segue (319) precedes Segue_Boundary (320) because a name sorts before any longer name it
    ''' begins. The same rule puts VoiceLink_EV after Voice.
    ''' </summary>
    Segue_Boundary = 320
    Self = 321
    Separator = 322
    SFX = 323
    ShowLink = 324
    Silence = 325
    SliderPoint = 326
    ''' <summary>
    ''' Lower-case smsitem (327) sits at its case-insensitive place between SliderPoint and
    ''' SocialMedia, as phoneitem (291) does between PatronDataUpdate and Phono.
    ''' </summary>
    smsitem = 327
    SocialMedia = 328
    SocialNetwork = 329
    SocialPosts = 330
    SoftMarker = 331
    Solus = 332
    SongFromPlaylist = 333
    SongItem = 334
    Songs = 335
    SpendTime = 336
    Split = 337
    SplitHardBreak = 338
    SplitItem = 339
    Spot = 340
    SpotBreak = 341
    StackedEvent = 342
    Standard = 343
    Start = 344
    StartSegue = 345
    StaticMessage = 346
    Stationery = 347
    StationId = 348
    StatusItem = 349
    Stopset = 350
    StreamVO = 351
    SubHour = 352
    SubTotal = 353
    Sweep = 354
    Sweeper = 355
    SweeperGroup = 356
    Sweepers = 357
    SweepStart = 358
    Synthetic = 359
    Talk = 360
    Tease = 361
    TelephoneControlItem = 362
    TimeAnnouncement = 363
    TimeBreak = 364
    Timeitem = 365
    TimeOfDay = 366
    TimeSignal = 367
    Timing = 368
    TimingEntry = 369
    TimingExit = 370
    Title = 371
    Traffic = 372
    Trail = 373
    TransBreak = 374
    Triggeritem = 375
    TwitterUpdate = 376
    Type = 377
    Undefined = 378
    Unknown = 379
    UnknownOrNoItem = 380
    USER = 381
    Video = 382
    VideoAudio = 383
    Virtual = 384
    VirtualTrackChange = 385
    Voice = 386
    VoiceLink_EV = 387
    VoiceLink_VT = 388
    VoiceOver = 389
    Voicetrack = 390
    VoicetrackItem = 391
    VT = 392
    VTItem = 393
    WaitingForGo = 394
    Weather = 395
    WeatherItem = 396
    WebStream = 397
    ''' <summary>
    ''' YellowFlash (398) is the highest value. No member uses 99, between HourStart (98) and AD
    ''' (100).
    ''' </summary>
    YellowFlash = 398
End Enum
