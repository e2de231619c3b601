' Holds the program's shared state and its startup: Main builds the item catalog with LoadItems
' and then runs the menu form. LoadItems registers the spawn categories first, then creates each
' item through CItem factory methods and hands it to LoadItems_Add, which appends it to the
' BaseItems array and to its category's item list. The lookup and random-pick helpers read those
' two collections afterwards, and every random draw here comes from the single shared TheRandom.
' The module also holds the story texts, a sound-effect player that finds .wav files under the
' Data folder, and a pair of helpers that write and read an optional item behind a presence flag.
Imports System.IO
Imports System.Windows.Forms
Imports AlnerenFMOD

''' <summary>
''' Module members are shared across the whole program without qualification, so the forms,
''' TheRandom and the item tables below act as global state that any code can read or change.
''' </summary>
Module mdlMain

    ''' <summary>
    ''' Each form is created once and kept in these fields. Main shows only myFrmMenu, so the other
    ''' two stay hidden until some other code shows them.
    ''' </summary>
    Public myFrmMain As New frmMain
    Public myFrmMenu As New frmMenu
    Public myFrmLoading As New frmLoading

    ''' <summary>
    ''' One generator serves every random choice in this module: sound variants, the report time,
    ''' and category and item picks. It is not seeded explicitly, so the sequences differ from run
    ''' to run.
    ''' </summary>
    Public TheRandom As New Random()

    ''' <summary>
    ''' The parts are joined with pairs of vbNewLine, so each paragraph is separated by one blank
    ''' line when the text is shown.
    ''' </summary>
    Public Const IntroductionStory As String = "You awake..." & vbNewLine & vbNewLine & _
    "You wonder where you are for a moment.  You realize that you're in an oddly silent city.  No cars.  No planes.  No people.  What's going on?" & vbNewLine & vbNewLine & _
    "You soon realize that you have nothing with you.  You're going to have to fend for yourself until you can find out what is going on.  Find food, water, and shelter." & vbNewLine & vbNewLine & _
    "You wonder where everyone could have gone.  Perhaps some disaster happened and they escaped east, over the bridges, into the suburbs?" & vbNewLine & vbNewLine & _
    "You begin to wander a bit, exploring your immediate surroundings, and then you hear something you have never heard before.  Something like a crowd of moaning people..."

    ''' <summary>
    ''' Builds the report text anew on each call, because its date line depends on the current time
    ''' and on TheRandom. Two calls therefore usually give different dates.
    ''' </summary>
    Public Function IntelligenceStory() As String
        Dim Str As String = "You read the intelligence report:" & vbNewLine & vbNewLine
        ' The DATE value is now minus 3 days, minus a random 0–22 hours and 0–58 minutes (the
        ' upper bound of Next is exclusive), minus the current second count, which brings the
        ' seconds to about zero. Example: at 14:30:45 with draws of 5 and 10, the stamp is
        ' 09:20:00 three days earlier. The & turns the DateTime into text with the default
        ' date-to-string conversion.
        Str = Str & _
               "INTELLIGENCE DIVISION" & vbNewLine & _
               "UNITED STATES ARMY" & vbNewLine & _
               "INTELLIGENCE REPORT" & vbNewLine & _
               "DATE: " & DateTime.Now - New TimeSpan(3, TheRandom.Next(0, 23), TheRandom.Next(0, 59), Now.Second) & vbNewLine & vbNewLine
        ' The sections cover north, south and east in that order. Every section but the last ends
        ' with a blank line, so the returned text has no trailing newline.
        Str = Str & "To the north, we have spotted abnormally large insects.  Considered very dangerous due to their numbers.  One insect appears to be the queen.  Killing queen will hopefully end assaults from underground.  Avoid uncovered earth to avoid insect attacks." & vbNewLine & vbNewLine
        Str = Str & "To the south, there are what we are calling 'brutes.'  Humanoid shaped flesh blobs, of some sort.  Use concentrated fire from afar to neutralize." & vbNewLine & vbNewLine
        Str = Str & "To the east, there are half-infected humanoids with increased intelligence.  Beware, they use traditional weapons, such as axes and archery.  Pick off individuals with long range weapons, as they are most dangerous when they work together."
        IntelligenceStory = Str
    End Function

    Public Const SuburbsStory As String = "You hack at the military barricade, fearing what dastardly creatures are still on your tail.  You hear gun fire to the east--the first sign that there are people still alive!  Have you finally escaped this disaster?" & vbNewLine & vbNewLine & _
    "As you break down the barricade, the sound of gun fire begins to roar.  If the military built the barricades, perhaps they are just beyond the wall!"

    ''' <summary>
    ''' A constant so that it can be shown unchanged wherever the ending text is needed, with a
    ''' blank line before the closing sentence.
    ''' </summary>
    Public Const WinStory As String = "You run out into the open fields that are beyond the suburbs.  You hear an incredible bang echoing in the distance, then hear a thud behind you.  One of the creatures chasing you just had its head blown clean off.  Twoard the sound of the bang, you see a chinook helicoptor and soldiers waving at you and cheering." & vbNewLine & vbNewLine & _
    "You have survived."

    ''' <summary>
    ''' Each doubled quote inside the literal becomes one quote character, and these mark the
    ''' soldier's speech in the displayed text.
    ''' </summary>
    Public Const SoldierStory As String = "A soldier spots you and motions you to come closer." & vbNewLine & vbNewLine & _
    "The soldier says, ""Holy shit!  You must be the only survivor!  Did you just get out of the city by yourself?""" & vbNewLine & vbNewLine & _
    "He sighs in relief, knowing that you somehow did escape the city by yourself.  He continues, ""I'm glad you got out of that Hellhole, but things are not much better around here.  We're running out of ammunition and no one has radioed us about getting out of here.  If you want to live, listen very carefully to what I'm going to tell you.""" & vbNewLine & vbNewLine & _
    "He takes a drink out of his canteen and tells you the intelligence he has: ""Alright, some kind of disease is spreading.  We don't know where it came from or anything, but we know it makes all sorts of abnormalities.  We have found that the disease spreads to other creatures, such as dogs and even insects, but we aren't sure how it spreads.""" & vbNewLine & vbNewLine & _
    "Our orders are to stay here and pick up survivors.  But without any radio contact for days, we cannot guarantee you safe passage out of here.  We will try to keep the fort clear and you're welcome to stay, but personally, I'd advise you to keep going east.  If you're tough enough to get out of the city, you probably have the brawn to get out of these damned suburbs.  There should be another military checkpoint out there that can help you out... if they're still alive.""" & vbNewLine & vbNewLine & _
    "Best of luck to you... oh, take this intelligence report.  It could make your trip easier."""

    ''' <summary>
    ''' Declared with an upper bound of -1, which makes an empty array. Loops that run To
    ''' GetUpperBound(0) therefore do nothing until LoadItems_Add grows it.
    ''' </summary>
    Public BaseItems(-1) As CItem
    ''' <summary>
    ''' Filled at the top of LoadItems, before any item is made. GetSpawnCategory searches it in
    ''' order and the first matching name wins.
    ''' </summary>
    Public SpawnCategories As New List(Of CSpawnCategory)
    ''' <summary>
    ''' A Byte-backed region selector in which Suburbs takes the implicit value 1.
    ''' GetRandomSpawnCategory passes it to CategoryChance so that categories are weighted per
    ''' region.
    ''' </summary>
    Public Enum ERegion As Byte
        City = 0
        Suburbs
    End Enum

    ''' <summary>
    ''' One audio player is shared by every sound effect, and in this module FMOD_PlaySoundEffect is
    ''' its only caller.
    ''' </summary>
    Public FMOD As New CAlnerenFMOD
    ''' <summary>
    ''' A global switch that is read on each FMOD_PlaySoundEffect call. Setting it to False silences
    ''' effects without touching the FMOD object.
    ''' </summary>
    Public PlaySoundEffects As Boolean = True

    ''' <summary>
    ''' Turns a base name into a .wav file under Data and plays it. An exact file name is used when
    ''' it exists. Otherwise any file whose name starts with the base name is a candidate, so one
    ''' name can stand for several recorded variants.
    ''' </summary>
    Public Sub FMOD_PlaySoundEffect(ByVal FileName As String)
        ' A Nothing or empty name returns at once, before any file lookup.
        If FileName Is Nothing Then Exit Sub
        If FileName = "" Then Exit Sub

        ' This is checked after the name checks but before any disk access, so disabled effects
        ' cause no file-system calls.
        If PlaySoundEffects = False Then Exit Sub
        ' App_Path() is joined directly to "Data\", so its result has to end with a path separator
        ' for the path to be valid.
        If File.Exists(App_Path() & "Data\" & FileName & ".wav") Then
            FMOD.Play(App_Path() & "Data\" & FileName & ".wav", False)
        Else
            ' This fallback uses the wildcard Name*.wav in Data only, not in subfolders. Example:
            ' for "Whoosh" with Whoosh1.wav and Whoosh2.wav present, each plays about half the
            ' time. With no match the array is empty and nothing plays.
            Dim Files() As String = Directory.GetFiles(App_Path() & "Data\", FileName & "*.wav", SearchOption.TopDirectoryOnly)
            ' Next(0, Length) excludes Length, so the chosen index is always within the array.
            If Files.Length > 0 Then FMOD.Play(Files(TheRandom.Next(0, Files.Length)), False)
        End If
    End Sub

    ''' <summary>
    ''' The Windows Forms UI thread needs the single-threaded apartment for COM-based features such
    ''' as the clipboard and common dialogs.
    ''' </summary>
    <STAThread()> _
    Sub Main()
        ' Runs before the message loop, so BaseItems and SpawnCategories are already filled when
        ' any form code can reach them.
        LoadItems()

        ' Blocks until the menu form closes; closing it ends the message loop, and Main then
        ' returns.
        Application.Run(myFrmMenu)
    End Sub

    ''' <summary>
    ''' Builds the whole static catalog. Categories come first because every item line looks its
    ''' category up by name. An unknown name gives Nothing, and such an item is kept only in
    ''' BaseItems. Nothing here clears the collections, so calling this twice would register every
    ''' category and item a second time.
    ''' </summary>
    Public Sub LoadItems()
        ' Each category has a name and three chance values. CategoryChance(Region) reads them per
        ' region, and GetRandomSpawnCategory uses that chance to accept or reject a drawn
        ' category.
        SpawnCategories.Add(New CSpawnCategory("residential", 0.3, 0.5, 0.05))
        SpawnCategories.Add(New CSpawnCategory("police", 0.1, 0.1, 0.05))
        SpawnCategories.Add(New CSpawnCategory("restaurant", 0.2, 0.1, 0.1))
        SpawnCategories.Add(New CSpawnCategory("hardware", 0.1, 0.05, 0.2))
        SpawnCategories.Add(New CSpawnCategory("grocery", 0.3, 0.05, 0.1))
        SpawnCategories.Add(New CSpawnCategory("school", 0.1, 0.05, 0.05))
        SpawnCategories.Add(New CSpawnCategory("sports shop", 0.1, 0.01, 0.1))
        SpawnCategories.Add(New CSpawnCategory("office", 0.3, 0.01, 0.1))
        SpawnCategories.Add(New CSpawnCategory("clothing shop", 0.1, 0.02, 0.1))
        SpawnCategories.Add(New CSpawnCategory("hospital", 0.1, 0.05, 0.1))
        SpawnCategories.Add(New CSpawnCategory("military", 0.05, 0.001, 0.1))

        'DEFAULT MELEE WEAPONS
        LoadItems_Add(CItem.NewMeleeWeapon("Human Hand", New CSymbol("!"c, Color.Pink), Nothing, 0, False, 0.1, Integer.MaxValue, 0.95, 1, "Whoosh"))
        ' The default weapons in this group pass Nothing as their category, so LoadItems_Add puts
        ' them in BaseItems only. They never appear in a category's item list, but the
        ' parameterless GetRandomBaseItem can still return them.
        LoadItems_Add(CItem.NewMeleeWeapon("Canine Teeth", New CSymbol("!"c, Color.White), Nothing, 0, False, 0.1, Integer.MaxValue, 0.95, 5, ""))
        LoadItems_Add(CItem.NewMeleeWeapon("Fleshmite Claw", New CSymbol("!"c, Color.White), Nothing, 0, False, 0.1, Integer.MaxValue, 0.95, 8, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Flesh Brute Hand", New CSymbol("!"c, Color.White), Nothing, 0, False, 0.1, Integer.MaxValue, 0.95, 7, "Whoosh"))

        'SPAWN MELEE WEAPONS
        LoadItems_Add(CItem.NewMeleeWeapon("Table Leg", New CSymbol("/"c, Color.Brown), GetSpawnCategory("residential"), 1, False, 2, 25, 0.6, 6, "Whoosh"))
        ' From here on each item names its category through GetSpawnCategory, and LoadItems_Add
        ' uses that to add the item to the category's BaseItems list as well.
        LoadItems_Add(CItem.NewMeleeWeapon("Vacuum Cleaner", New CSymbol("&"c, Color.DarkGreen), GetSpawnCategory("residential"), 1, False, 8, 15, 0.2, 20, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Lamp", New CSymbol("&"c, Color.Yellow), GetSpawnCategory("residential"), 1, False, 3, 5, 0.33, 12, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Television", New CSymbol("#"c, Color.DarkGray), GetSpawnCategory("residential"), 1, False, 65, 30, 0.1, 28, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Fireplace Poker", New CSymbol("|"c, Color.Red), GetSpawnCategory("residential"), 1, False, 2, 400, 0.6, 18, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Floor Lamp", New CSymbol("|"c, Color.Yellow), GetSpawnCategory("residential"), 1, False, 6, 100, 0.5, 16, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Car Jack", New CSymbol("&"c, Color.Gray), GetSpawnCategory("residential"), 1, False, 10, 350, 0.3, 22, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Tire Iron", New CSymbol("\"c, Color.Gray), GetSpawnCategory("residential"), 1, False, 5, 500, 0.7, 20, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Chair", New CSymbol("#"c, Color.Brown), GetSpawnCategory("residential"), 1, False, 7, 3, 0.7, 8, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Chop Stick", New CSymbol("\"c, Color.LightCoral), GetSpawnCategory("residential"), 2, False, 0.01, 0, 0.4, 2, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Book", New CSymbol("?"c, Color.DarkGreen), GetSpawnCategory("residential"), 1, False, 2, 10, 0.1, 2, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Clothes Hangar", New CSymbol("&"c, Color.White), GetSpawnCategory("residential"), 1, False, 0.01, 10, 0.2, 2, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Pencil", New CSymbol("/"c, Color.Yellow), GetSpawnCategory("residential"), 1, False, 0.01, 5, 0.3, 2, "Whoosh"))

        ' Restaurant items are registered the same way. Order within a category only sets the
        ' position in that category's list.
        LoadItems_Add(CItem.NewMeleeWeapon("Fork", New CSymbol("/"c, Color.Silver), GetSpawnCategory("restaurant"), 1, False, 0.01, 10, 0.1, 2, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Spoon", New CSymbol("\"c, Color.Silver), GetSpawnCategory("restaurant"), 1, False, 0.01, 10, 0.1, 1, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Butter Knife", New CSymbol("|"c, Color.Silver), GetSpawnCategory("restaurant"), 1, False, 0.01, 10, 0.1, 4, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Spork", New CSymbol("|"c, Color.DarkGray), GetSpawnCategory("restaurant"), 1, False, 0.01, 10, 0.1, 2, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Butcher Knife", New CSymbol("/"c, Color.Gray), GetSpawnCategory("restaurant"), 1, False, 1, 300, 0.6, 18, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Pan", New CSymbol("\"c, Color.Silver), GetSpawnCategory("restaurant"), 1, False, 0.2, 150, 0.4, 6, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Stool", New CSymbol("#"c, Color.DarkRed), GetSpawnCategory("restaurant"), 1, False, 4, 10, 0.35, 8, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Glass Cup", New CSymbol("#"c, Color.LightCyan), GetSpawnCategory("restaurant"), 1, False, 0.1, 1, 0.2, 10, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Crowbar", New CSymbol("\"c, Color.DarkGray), GetSpawnCategory("hardware"), 1, False, 5, 500, 0.7, 35, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Fire Hatchet", New CSymbol("/"c, Color.Red), GetSpawnCategory("hardware"), 0.8, False, 5, 400, 0.75, 40, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Chainsaw", New CSymbol("&"c, Color.Orange), GetSpawnCategory("hardware"), 0.6, False, 30, 200, 0.66, 100, "Chainsaw"))
        LoadItems_Add(CItem.NewMeleeWeapon("Shovel", New CSymbol("\"c, Color.LightGray), GetSpawnCategory("hardware"), 1, False, 3, 300, 0.75, 18, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Lumber Axe", New CSymbol("/"c, Color.IndianRed), GetSpawnCategory("hardware"), 0.9, False, 10, 400, 0.7, 60, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Power Drill", New CSymbol("&"c, Color.GreenYellow), GetSpawnCategory("hardware"), 1, False, 3, 350, 0.2, 18, "Power Drill"))
        LoadItems_Add(CItem.NewMeleeWeapon("Railroad Spike", New CSymbol("\"c, Color.DarkKhaki), GetSpawnCategory("hardware"), 0.5, False, 3, 500, 0.25, 16, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Silver Railroad Spike", New CSymbol("\"c, Color.Silver), GetSpawnCategory("hardware"), 0.5, False, 3, 500, 0.25, 16, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Fire Extinguisher", New CSymbol("\"c, Color.Red), GetSpawnCategory("hardware"), 1, False, 16, 5000, 0.5, 22, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Spare Tire", New CSymbol("0"c, Color.DarkGray), GetSpawnCategory("hardware"), 1, False, 15, 5000, 0.2, 20, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Trash Can", New CSymbol("#"c, Color.Silver), GetSpawnCategory("hardware"), 1, False, 4, 200, 0.3, 10, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Empty Oil Drum", New CSymbol("#"c, Color.SlateGray), GetSpawnCategory("hardware"), 1, False, 60, 500, 0.1, 30, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Screw Driver", New CSymbol("\"c, Color.Orange), GetSpawnCategory("hardware"), 1, False, 0.1, 400, 0.2, 5, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Hammer", New CSymbol("/"c, Color.Orange), GetSpawnCategory("hardware"), 1, False, 2, 400, 0.75, 14, "Whoosh"))
        ' Hammer is registered under hardware and then also added to the residential list. The
        ' same CItem instance is shared by both lists. GetBaseItem has to run after the
        ' LoadItems_Add above it; otherwise it returns Nothing, and Nothing would be added to the
        ' list.
        GetSpawnCategory("residential").BaseItems.Add(GetBaseItem("Hammer"))
        LoadItems_Add(CItem.NewMeleeWeapon("Wood Plank", New CSymbol("-"c, Color.Brown), GetSpawnCategory("hardware"), 20, False, 3, 400, 0.33, 14, "Whoosh"))
        ' The same shared-instance pattern as Hammer: one Wood Plank object sits in both the
        ' hardware and the residential lists.
        GetSpawnCategory("residential").BaseItems.Add(GetBaseItem("Wood Plank"))
        LoadItems_Add(CItem.NewMeleeWeapon("Nail", New CSymbol("|"c, Color.Gray), GetSpawnCategory("hardware"), 50, True, 0.01, 100, 0.05, 2, "Whoosh"))
        ' Nail goes into both category lists as well. Its name is also the ammunition name given
        ' to the Nail Gun further down.
        GetSpawnCategory("residential").BaseItems.Add(GetBaseItem("Nail"))

        LoadItems_Add(CItem.NewMeleeWeapon("Baseball Bat", New CSymbol("\"c, Color.Brown), GetSpawnCategory("sports shop"), 1, False, 2, 100, 0.8, 16, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Tennis Racket", New CSymbol("/"c, Color.Wheat), GetSpawnCategory("sports shop"), 1, False, 2, 200, 0.6, 6, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Ski Pole", New CSymbol("|"c, Color.Cyan), GetSpawnCategory("sports shop"), 1, False, 0.2, 100, 0.5, 6, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Ice Skate", New CSymbol("]"c, Color.Snow), GetSpawnCategory("sports shop"), 1, False, 3, 200, 0.15, 10, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Hockey Stick", New CSymbol("/"c, Color.Blue), GetSpawnCategory("sports shop"), 1, False, 2, 40, 0.8, 16, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Sword", New CSymbol("|"c, Color.YellowGreen), GetSpawnCategory("sports shop"), 0.0001, False, 6, 500, 0.85, 45, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Pen", New CSymbol("/"c, Color.DarkBlue), GetSpawnCategory("office"), 1, False, 0.01, 5, 0.2, 2, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("CRT Monitor", New CSymbol("#"c, Color.LightGray), GetSpawnCategory("office"), 1, False, 65, 30, 0.2, 28, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Office Chair", New CSymbol("#"c, Color.DarkGray), GetSpawnCategory("office"), 1, False, 6, 8, 0.9, 8, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Ruler", New CSymbol("|"c, Color.Orange), GetSpawnCategory("school"), 1, False, 0.02, 1, 0.2, 6, "Whoosh"))
        LoadItems_Add(CItem.NewMeleeWeapon("Yard Stick", New CSymbol("|"c, Color.PeachPuff), GetSpawnCategory("school"), 1, False, 0.06, 1, 0.9, 8, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Cash Register", New CSymbol("#"c, Color.Beige), GetSpawnCategory("grocery"), 0.5, False, 10, 10, 0.15, 25, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Police Baton", New CSymbol("\"c, Color.DarkGray), GetSpawnCategory("police"), 1, False, 2, 300, 0.8, 16, "Whoosh"))

        LoadItems_Add(CItem.NewMeleeWeapon("Combat Knife", New CSymbol("|"c, Color.LightGreen), GetSpawnCategory("military"), 1, False, 0.1, 400, 0.7, 17, "Whoosh"))


        'DEFAULT RANGED WEAPONS
        LoadItems_Add(CItem.NewAmmunition("9mm Bullet", New CSymbol("{"c, Color.Cyan), GetSpawnCategory("police"), 30, 0.01, Integer.MaxValue, 0, 0))
        ' The ranged weapon names its ammunition by the text "9mm Bullet", which matches the Name
        ' of the item registered just above. The MP5 below uses the same ammunition name.
        LoadItems_Add(CItem.NewRangedWeapon("Glock", New CSymbol("}"c, Color.Cyan), GetSpawnCategory("police"), 0.9, 2, 450, 0.2, 66, 8, "9mm Bullet", "Glock"))

        LoadItems_Add(CItem.NewAmmunition("12 Gauge Shell", New CSymbol("{"c, Color.Red), GetSpawnCategory("police"), 12, 0.01, Integer.MaxValue, 0, 0))
        ' Paired with the shell registered just above it through the ammunition name "12 Gauge
        ' Shell".
        LoadItems_Add(CItem.NewRangedWeapon("12 Gauge Shotgun", New CSymbol("}"c, Color.Red), GetSpawnCategory("police"), 0.5, 8, 500, 0.5, 200, 7, "12 Gauge Shell", "Shotgun"))

        ' The MP5 reuses both the 9mm ammunition name and the "Glock" text given for the Glock.
        LoadItems_Add(CItem.NewRangedWeapon("MP5", New CSymbol("}"c, Color.Navy), GetSpawnCategory("police"), 0.6, 8, 600, 0.6, 66, 7, "9mm Bullet", "Glock"))

        'SPAWN RANGED WEAPONS
        LoadItems_Add(CItem.NewAmmunition(".22 Bullet", New CSymbol("{"c, Color.Silver), GetSpawnCategory("residential"), 10, 0.01, Integer.MaxValue, 0, 0))
        ' Each of these pairs registers the ammunition item just before the weapon that names it.
        LoadItems_Add(CItem.NewRangedWeapon(".22 Rifle", New CSymbol("}"c, Color.Silver), GetSpawnCategory("residential"), 0.7, 4, 500, 0.6, 40, 10, ".22 Bullet", "22 Caliber"))
        LoadItems_Add(CItem.NewAmmunition(".45 Bullet", New CSymbol("{"c, Color.LightGray), GetSpawnCategory("residential"), 6, 0.01, Integer.MaxValue, 0, 0))
        LoadItems_Add(CItem.NewRangedWeapon(".45 Revolver", New CSymbol("}"c, Color.LightGray), GetSpawnCategory("residential"), 0.5, 3, 450, 0.15, 150, 7, ".45 Bullet", "Magnum"))

        ' The Nail Gun names "Nail" as its ammunition, which is the melee-weapon item registered
        ' under hardware.
        LoadItems_Add(CItem.NewRangedWeapon("Nail Gun", New CSymbol("}"c, Color.Orange), GetSpawnCategory("hardware"), 1, 7, 500, 0.6, 10, 3, "Nail", "Nail Gun"))

        LoadItems_Add(CItem.NewAmmunition("5.56 Bullet", New CSymbol("{"c, Color.Green), GetSpawnCategory("military"), 30, 0.01, Integer.MaxValue, 0, 0))
        ' M-16 and its 5.56 ammunition are added to the military category.
        LoadItems_Add(CItem.NewRangedWeapon("M-16", New CSymbol("}"c, Color.Green), GetSpawnCategory("military"), 0.4, 8, 600, 0.55, 100, 10, "5.56 Bullet", "M-16"))

        LoadItems_Add(CItem.NewAmmunition("Arrow", New CSymbol("{"c, Color.Brown), GetSpawnCategory("sports shop"), 20, 0.03, 20, 0.8, 20))
        ' Bow and Crossbow each name an ammunition item from the sports shop category, registered
        ' right above them.
        LoadItems_Add(CItem.NewRangedWeapon("Bow", New CSymbol("}"c, Color.Brown), GetSpawnCategory("sports shop"), 1, 3, 200, 0.1, 66, 7, "Arrow", "Arrow"))

        LoadItems_Add(CItem.NewAmmunition("Crossbow Bolt", New CSymbol("{"c, Color.BurlyWood), GetSpawnCategory("sports shop"), 10, 0.02, 30, 0.2, 20))
        LoadItems_Add(CItem.NewRangedWeapon("Crossbow", New CSymbol("}"c, Color.BurlyWood), GetSpawnCategory("sports shop"), 1, 20, 300, 0.6, 80, 6, "Crossbow Bolt", "Crossbow"))


        'EXPLOSIVES
        LoadItems_Add(CItem.NewExplosive("Fragmentation Grenade", New CSymbol("*"c, Color.Green), GetSpawnCategory("military"), 6, 1, 200, 1))


        'FOOD & MEDICINE & SPECIAL CONSUMABLES
        LoadItems_Add(CItem.NewFood("Apple", New CSymbol(","c, Color.Red), GetSpawnCategory("school"), 3, 0.1, 5, 120, 10, 1, 1, "Chew"))
        ' The food items follow the same pattern: one NewFood call per item, with the category
        ' looked up by name.
        LoadItems_Add(CItem.NewFood("Bologna Sandwich", New CSymbol(","c, Color.Tan), GetSpawnCategory("residential"), 1, 0.1, 5, 300, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Orange", New CSymbol(","c, Color.Orange), GetSpawnCategory("residential"), 1, 0.1, 5, 120, 15, 1, 1, "Chew"))
        LoadItems_Add(CItem.NewFood("Tuna Sandwich", New CSymbol(","c, Color.Tan), GetSpawnCategory("residential"), 1, 0.1, 5, 200, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Vegetable Juice", New CSymbol(","c, Color.DarkRed), GetSpawnCategory("residential"), 6, 0.2, 365, 20, 100, 1, 1, "Sip"))
        LoadItems_Add(CItem.NewFood("Fruit Juice Box", New CSymbol(","c, Color.Pink), GetSpawnCategory("residential"), 8, 0.1, 365, 1, 100, 1, 0, "Sip"))
        LoadItems_Add(CItem.NewFood("Big Bag of Chips", New CSymbol(","c, Color.Yellow), GetSpawnCategory("residential"), 1, 0.01, 365, 100, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Rancid Milk", New CSymbol(","c, Color.White), GetSpawnCategory("residential"), 1, 0.5, 365, 1, 1, -5, 0, "Sip"))

        LoadItems_Add(CItem.NewFood("Energy Drink", New CSymbol(","c, Color.BlanchedAlmond), GetSpawnCategory("office"), 5, 0.2, 365, 20, 60, 5, 10, "Sip"))
        LoadItems_Add(CItem.NewFood("Box of Powder Donuts", New CSymbol(","c, Color.Gray), GetSpawnCategory("office"), 1, 0.1, 14, 60, 0, 1, 1, "Chew"))

        LoadItems_Add(CItem.NewFood("Sports Drink", New CSymbol(","c, Color.BlanchedAlmond), GetSpawnCategory("sports shop"), 3, 0.3, 365, 20, 150, 1, 10, "Sip"))


        LoadItems_Add(CItem.NewFood("Cola", New CSymbol(","c, Color.BlanchedAlmond), GetSpawnCategory("grocery"), 6, 0.4, 365, 2, 100, 1, 4, "Sip"))
        LoadItems_Add(CItem.NewFood("Turkey Sandwich", New CSymbol(","c, Color.Tan), GetSpawnCategory("grocery"), 1, 0.1, 5, 300, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Water Bottle", New CSymbol(","c, Color.Blue), GetSpawnCategory("grocery"), 6, 0.4, 365, 1, 200, 1, 0, "Sip"))
        LoadItems_Add(CItem.NewFood("Carrot", New CSymbol(","c, Color.OrangeRed), GetSpawnCategory("grocery"), 1, 0.1, 10, 75, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Chocolate Bar", New CSymbol(","c, Color.Chocolate), GetSpawnCategory("grocery"), 1, 0.1, 365, 60, 0, 1, 3, "Chew"))
        LoadItems_Add(CItem.NewFood("Energy Bar", New CSymbol(","c, Color.Beige), GetSpawnCategory("grocery"), 1, 0.1, 365, 125, 0, 5, 7, "Chew"))
        LoadItems_Add(CItem.NewFood("Bag of Pretzels", New CSymbol(","c, Color.Brown), GetSpawnCategory("grocery"), 1, 0.05, 365, 80, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Banana", New CSymbol(","c, Color.Yellow), GetSpawnCategory("grocery"), 1, 0.1, 7, 80, 7, 1, 1, "Chew"))

        LoadItems_Add(CItem.NewFood("Ham Sandwich", New CSymbol(","c, Color.Tan), GetSpawnCategory("restaurant"), 1, 0.1, 5, 300, 0, 1, 0, "Chew"))
        LoadItems_Add(CItem.NewFood("Bottled Water", New CSymbol(","c, Color.Blue), GetSpawnCategory("restaurant"), 1, 0.4, 365, 1, 200, 1, 0, "Sip"))
        LoadItems_Add(CItem.NewFood("Bag of Chips", New CSymbol(","c, Color.Yellow), GetSpawnCategory("restaurant"), 1, 0.05, 365, 60, 0, 1, 0, "Chew"))

        LoadItems_Add(CItem.NewFood("Box of Jelly-Filled Donuts", New CSymbol(","c, Color.Purple), GetSpawnCategory("police"), 1, 0.1, 14, 60, 0, 1, 1, "Chew"))

        LoadItems_Add(CItem.NewFood("Jello", New CSymbol(","c, Color.Purple), GetSpawnCategory("hospital"), 3, 0.1, 2, 30, 1, 1, 1, "Chew"))
        ' The medical items also go through NewFood, under the hospital category, and they end
        ' with an empty string where the other foods give "Chew" or "Sip".
        LoadItems_Add(CItem.NewFood("First Aid Box", New CSymbol(","c, Color.Red), GetSpawnCategory("hospital"), 1, 0.2, 5, 0, 0, 10, 0, ""))
        LoadItems_Add(CItem.NewFood("Box of Bandaids", New CSymbol(","c, Color.Salmon), GetSpawnCategory("hospital"), 1, 0.2, 1, 0, 0, 5, 0, ""))

        LoadItems_Add(CItem.NewFood("Meal, Ready-to-Eat", New CSymbol(","c, Color.Brown), GetSpawnCategory("military"), 3, 1, 0, 300, 100, 2, 2, "Chew"))

        ' The EWearable value picks the wearable slot. The torso, head and legs groups follow in
        ' that order.
        LoadItems_Add(CItem.NewClothing("T-Shirt", New CSymbol("["c, Color.White), GetSpawnCategory("clothing shop"), 5, 0.1, 100, CItem.EWearable.Torso, 0.01))
        LoadItems_Add(CItem.NewClothing("Collared Shirt", New CSymbol("["c, Color.CadetBlue), GetSpawnCategory("clothing shop"), 3, 0.1, 100, CItem.EWearable.Torso, 0.02))
        LoadItems_Add(CItem.NewClothing("Camoflauge Coat", New CSymbol("["c, Color.Green), GetSpawnCategory("military"), 10, 0.2, 200, CItem.EWearable.Torso, 0.03))
        LoadItems_Add(CItem.NewClothing("Winter Coat", New CSymbol("["c, Color.Blue), GetSpawnCategory("clothing shop"), 3, 0.2, 150, CItem.EWearable.Torso, 0.05))
        LoadItems_Add(CItem.NewClothing("Leather Coat", New CSymbol("["c, Color.Gray), GetSpawnCategory("clothing shop"), 1, 0.2, 200, CItem.EWearable.Torso, 0.1))
        LoadItems_Add(CItem.NewClothing("Fur Coat", New CSymbol("["c, Color.Tan), GetSpawnCategory("clothing shop"), 1, 0.1, 100, CItem.EWearable.Torso, 0.09))
        LoadItems_Add(CItem.NewClothing("Trenchcoat", New CSymbol("["c, Color.DarkGray), GetSpawnCategory("clothing shop"), 1, 0.2, 200, CItem.EWearable.Torso, 0.13))
        LoadItems_Add(CItem.NewClothing("Fencing Coat", New CSymbol("["c, Color.Snow), GetSpawnCategory("sports shop"), 1, 0.25, 100, CItem.EWearable.Torso, 0.15))
        LoadItems_Add(CItem.NewClothing("Wool Coat", New CSymbol("["c, Color.LightGray), GetSpawnCategory("clothing shop"), 1, 0.25, 200, CItem.EWearable.Torso, 0.15))
        LoadItems_Add(CItem.NewClothing("Kevlar Armor", New CSymbol("["c, Color.DarkBlue), GetSpawnCategory("police"), 0.9, 3, 250, CItem.EWearable.Torso, 0.25))
        LoadItems_Add(CItem.NewClothing("Army Combat Uniform", New CSymbol("["c, Color.Green), GetSpawnCategory("military"), 0.5, 4, 300, CItem.EWearable.Torso, 0.4))

        ' Every head item uses the "^" symbol. GetRandomBaseItem(Char) depends on symbols like
        ' this to pick within a group.
        LoadItems_Add(CItem.NewClothing("Baseball Cap", New CSymbol("^"c, Color.White), GetSpawnCategory("residential"), 1, 0.1, 50, CItem.EWearable.Head, 0.05))
        LoadItems_Add(CItem.NewClothing("Ski Mask", New CSymbol("^"c, Color.Snow), GetSpawnCategory("sports shop"), 1, 0.1, 50, CItem.EWearable.Head, 0.08))
        LoadItems_Add(CItem.NewClothing("Batting Helmet", New CSymbol("^"c, Color.Gray), GetSpawnCategory("sports shop"), 1, 0.2, 200, CItem.EWearable.Head, 0.25))
        LoadItems_Add(CItem.NewClothing("Bike Helmet", New CSymbol("^"c, Color.Blue), GetSpawnCategory("sports shop"), 1, 0.3, 100, CItem.EWearable.Head, 0.3))
        LoadItems_Add(CItem.NewClothing("Hardhat", New CSymbol("^"c, Color.Orange), GetSpawnCategory("hardware"), 1, 0.3, 200, CItem.EWearable.Head, 0.3))
        LoadItems_Add(CItem.NewClothing("Military Helmet", New CSymbol("^"c, Color.Green), GetSpawnCategory("military"), 0.5, 1, 100, CItem.EWearable.Head, 0.4))
        LoadItems_Add(CItem.NewClothing("Riot Helmet", New CSymbol("^"c, Color.Green), GetSpawnCategory("police"), 0.5, 1, 100, CItem.EWearable.Head, 0.5))
        LoadItems_Add(CItem.NewClothing("Motorcycle Helmet", New CSymbol("^"c, Color.DarkGray), GetSpawnCategory("sports shop"), 1, 0.5, 100, CItem.EWearable.Head, 0.6))

        LoadItems_Add(CItem.NewClothing("Khakis", New CSymbol("]"c, Color.Khaki), GetSpawnCategory("residential"), 1, 1, 100, CItem.EWearable.Legs, 0.05))
        LoadItems_Add(CItem.NewClothing("Jeans", New CSymbol("]"c, Color.Blue), GetSpawnCategory("clothing shop"), 1, 1, 300, CItem.EWearable.Legs, 0.1))
        LoadItems_Add(CItem.NewClothing("Camoflauge Pants", New CSymbol("]"c, Color.Green), GetSpawnCategory("military"), 0.5, 2, 300, CItem.EWearable.Legs, 0.13))
        LoadItems_Add(CItem.NewClothing("Snowpants", New CSymbol("]"c, Color.Snow), GetSpawnCategory("sports shop"), 1, 2, 100, CItem.EWearable.Legs, 0.15))
        LoadItems_Add(CItem.NewClothing("Football Leggings", New CSymbol("]"c, Color.Yellow), GetSpawnCategory("sports shop"), 1, 1, 100, CItem.EWearable.Legs, 0.18))
        LoadItems_Add(CItem.NewClothing("Motorcycle Leather Pants", New CSymbol("]"c, Color.DarkGray), GetSpawnCategory("sports shop"), 1, 1, 200, CItem.EWearable.Legs, 0.2))
    End Sub

    ''' <summary>
    ''' Registers one item in both collections. The category is looked up again by the item's
    ''' category name, so only a category already in SpawnCategories receives the item.
    ''' </summary>
    Public Sub LoadItems_Add(ByRef Item As CItem)
        If Item.SpawnCategory IsNot Nothing Then
            ' With unique category names this lookup returns the same instance that the item
            ' already refers to.
            Dim SpawnCategory As CSpawnCategory = GetSpawnCategory(Item.SpawnCategory.Name)
            If SpawnCategory IsNot Nothing Then SpawnCategory.BaseItems.Add(Item)
        End If

        ' Looks for a Nothing slot to reuse. BaseItems only grows through this method, which fills
        ' each slot it creates, so in this module the scan finds no such slot.
        For I As Integer = 0 To BaseItems.GetUpperBound(0)
            If BaseItems(I) Is Nothing Then
                BaseItems(I) = Item
                Exit For
            End If
        Next
        ' The array grows by one element on every call, which copies the existing entries, and the
        ' new last slot receives the item. After the first call the upper bound is 0, and after n
        ' calls it is n-1.
        ReDim Preserve BaseItems(BaseItems.GetUpperBound(0) + 1)
        BaseItems(BaseItems.GetUpperBound(0)) = Item
    End Sub

    ''' <summary>
    ''' Writes a Boolean presence flag, and only for a non-Nothing item does it add the item's own
    ''' data through CItem.Save. LoadItem reads in the same order, so the two methods must stay in
    ''' step.
    ''' </summary>
    Public Sub SaveItem(ByRef S As BinaryWriter, ByRef Item As CItem)
        If Item Is Nothing Then
            S.Write(False)
        Else
            S.Write(True)
            Item.Save(S)
        End If
    End Sub

    Public Function LoadItem(ByRef S As BinaryReader) As CItem
        ' Reads the flag written by SaveItem. True means item data follows, and the CItem stream
        ' constructor reads it. False returns Nothing without reading anything more.
        If S.ReadBoolean() = True Then
            Return New CItem(S)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Picks uniformly over all BaseItems, including the default weapons that have no category.
    ''' Next() is never negative, so the Mod keeps the index in 0..count-1. With an empty array the
    ''' Mod by zero throws.
    ''' </summary>
    Public Function GetRandomBaseItem() As CItem
        Return BaseItems(TheRandom.Next() Mod (BaseItems.GetUpperBound(0) + 1))
    End Function

    ''' <summary>
    ''' A linear search that returns the first item whose Name equals the argument, or Nothing. Name
    ''' is read from each slot without a check, so every slot it reaches must hold an item.
    ''' </summary>
    Public Function GetBaseItem(ByVal Name As String) As CItem
        For I As Integer = 0 To BaseItems.GetUpperBound(0)
            If BaseItems(I).Name = Name Then
                Return BaseItems(I)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A linear search by name over SpawnCategories. An unknown name returns Nothing, which
    ''' LoadItems_Add treats as having no category.
    ''' </summary>
    Public Function GetSpawnCategory(ByVal Name As String) As CSpawnCategory
        For I As Integer = 0 To SpawnCategories.Count - 1
            If SpawnCategories(I).Name = Name Then
                Return SpawnCategories(I)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Rejection sampling: draw a category uniformly, then accept it with probability
    ''' CategoryChance(Region). Each category is returned in proportion to its chance for that
    ''' region; for example, one at 0.3 comes back three times as often as one at 0.1. A chance of 1
    ''' or more always accepts, because NextDouble is below 1. An empty list makes the Mod throw.
    ''' </summary>
    Public Function GetRandomSpawnCategory(ByVal Region As ERegion) As CSpawnCategory
        Do
            Dim I As Integer = TheRandom.Next() Mod SpawnCategories.Count
            ' If every category's chance for the region were zero, this test would only pass when
            ' NextDouble returns exactly 0, so the loop would in practice not return.
            If TheRandom.NextDouble() <= SpawnCategories(I).CategoryChance(Region) Then
                Return SpawnCategories(I)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Uses the same rejection pattern over BaseItems and keeps only items whose symbol character
    ''' matches. Each matching item is equally likely; for example, "^"c returns one of the eight
    ''' head items. If no item uses the character, the loop never returns.
    ''' </summary>
    Public Function GetRandomBaseItem(ByVal Character As Char) As CItem
        Do
            Dim Item As CItem = BaseItems(TheRandom.Next() Mod (BaseItems.GetUpperBound(0) + 1))
            If Item.Symbol.Character = Character Then Return Item
        Loop
    End Function

End Module
