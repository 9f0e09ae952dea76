''' <summary>
''' Holds one map category, where OsmTag is a semicolon-separated list of key=value pairs such as
''' "amenity=bar;amenity=pub". An instance created with no initializers gets the defaults below: the
''' first Palette color, the "generic" icon, sort position 0 and enabled.
''' </summary>
Public Class CategoryData
    Public Property Id As Integer
    Public Property Name As String = ""
    Public Property OsmTag As String = ""
    Public Property Color As String = "#6366f1"
    Public Property Icon As String = "generic"
    Public Property SortOrder As Integer = 0
    Public Property IsEnabled As Boolean = True

    ''' <summary>
    ''' Derives a lowercase identifier from the category. When OsmTag is blank, it uses the name
    ''' with spaces turned into underscores, so "Fast Food" becomes "fast_food".
    ''' </summary>
    Public ReadOnly Property CategoryKey As String
        Get
            If String.IsNullOrWhiteSpace(OsmTag) Then
                Return Name.ToLower().Replace(" ", "_")
            End If
            ' Only the first tag counts: "amenity=pharmacy;healthcare=pharmacy" gives
            ' "amenity_pharmacy". Two categories whose OsmTag starts with the same pair get the
            ' same key. The presets below all start with different pairs, so their keys are
            ' distinct.
            Return OsmTag.Split(";"c)(0).Trim().Replace("=", "_").ToLower()
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on every read, so changing the returned list does not change the category.
    ''' The OsmTag string stays the only stored form of the tags.
    ''' </summary>
    Public ReadOnly Property ParsedTags As List(Of KeyValuePair(Of String, String))
        Get
            Dim result As New List(Of KeyValuePair(Of String, String))()
            If String.IsNullOrWhiteSpace(OsmTag) Then Return result

            ' Each part is split on "=" and kept only when that gives exactly two pieces. A
            ' trailing ";" or a bare "amenity" is skipped, and so is "a=b=c". "shop=" is kept,
            ' with an empty value. Duplicate pairs are kept in their original order.
            For Each part As String In OsmTag.Split(";"c)
                Dim kv As String() = part.Trim().Split("="c)
                If kv.Length = 2 Then
                    ' Keys and values are trimmed separately, so "shop = clothes" yields the pair
                    ' ("shop", "clothes").
                    result.Add(New KeyValuePair(Of String, String)(kv(0).Trim(), kv(1).Trim()))
                End If
            Next

            Return result
        End Get
    End Property

    Public ReadOnly Property IconEmoji As String
        Get
            ' An icon name that isn't in IconMap falls back to the generic emoji rather than
            ' failing.
            Return CategoryIcons.GetEmoji(Icon)
        End Get
    End Property

    ''' <summary>Returns the translated name based on current language.</summary>
    Public ReadOnly Property LocalizedName As String
        Get
            ' The English Name is the lookup key. A category renamed by the user, or any name
            ' missing from FrenchMap, is shown exactly as stored.
            Return CategoryTranslations.GetTranslated(Name)
        End Get
    End Property

    ''' <summary>
    ''' Returns the translated name, so any control that lists CategoryData objects through ToString
    ''' shows the text for the current language.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return LocalizedName
    End Function
End Class

''' <summary>
''' Built-in French translations for all preset category names.
''' </summary>
Public Module CategoryTranslations
    ''' <summary>
    ''' Keys must match the Name values used in CategoryPresets. Renaming a preset without updating
    ''' its key here leaves that name untranslated. The comparer ignores case, so "hospitals" also
    ''' finds "Hôpitaux".
    ''' </summary>
    Private ReadOnly FrenchMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Pharmacies", "Pharmacies"}, {"Hospitals", "Hôpitaux"}, {"Clinics", "Cliniques"}, {"Dentists", "Dentistes"}, {"Veterinaries", "Vétérinaires"}, {"Opticians", "Opticiens"},
        {"Restaurants", "Restaurants"}, {"Fast Food", "Restauration rapide"}, {"Cafés", "Cafés"}, {"Bars & Pubs", "Bars et pubs"}, {"Bakeries", "Boulangeries"}, {"Supermarkets", "Supermarchés"},
        {"Convenience Stores", "Dépanneurs"}, {"Clothing", "Vêtements"}, {"Electronics", "Électronique"}, {"Hardware", "Quincailleries"}, {"Furniture", "Meubles"}, {"Department Stores", "Grands magasins"},
        {"Banks", "Banques"}, {"Post Offices", "Bureaux de poste"}, {"Notaries / Lawyers", "Notaires / Avocats"}, {"Insurance", "Assurances"}, {"Real Estate", "Immobilier"}, {"Accountants", "Comptables"},
        {"Schools", "Écoles"}, {"Kindergartens", "Maternelles"}, {"Universities", "Universités"}, {"Libraries", "Bibliothèques"}, {"Daycares", "Garderies"},
        {"Car Dealers", "Concessionnaires"}, {"Garages / Repair", "Garages / Réparation"}, {"Car Wash", "Lave-autos"}, {"Gas Stations", "Stations-service"}, {"Car Rental", "Location d'autos"}, {"Tire Shops", "Pneus"},
        {"Gyms / Fitness", "Gyms / Fitness"}, {"Parks", "Parcs"}, {"Swimming Pools", "Piscines"}, {"Cinemas", "Cinémas"}, {"Sports Centres", "Centres sportifs"},
        {"Hotels", "Hôtels"}, {"Motels", "Motels"}, {"B&Bs / Guest Houses", "Gîtes / Auberges"}, {"Campgrounds", "Campings"}, {"Attractions", "Attractions"}
    }

    Public Function GetTranslated(englishName As String) As String
        ' The map is consulted only when Loc.Language is "fr". Any other language returns the
        ' input unchanged.
        If Loc.Language = "fr" AndAlso FrenchMap.ContainsKey(englishName) Then
            Return FrenchMap(englishName)
        End If
        Return englishName
    End Function
End Module

Public Module CategoryIcons
    ''' <summary>
    ''' Uses the default case-sensitive comparer, so "Shop" is not found and GetEmoji returns the
    ''' generic emoji for it.
    ''' </summary>
    Public ReadOnly IconMap As New Dictionary(Of String, String) From {
        {"generic", "📍"}, {"shop", "🛒"}, {"vehicle", "🚗"}, {"medical", "🩺"}, {"restaurant", "🍽"},
        {"education", "🎓"}, {"sport", "🏃"}, {"legal", "⚖"}, {"animal", "🐾"}, {"beauty", "✂"},
        {"repair", "🔧"}, {"lodging", "🏨"}, {"pharmacy", "💊"}, {"hospital", "🏥"}, {"tooth", "🦷"}, {"fuel", "⛽"},
        {"music", "🎵"}, {"tree", "🌳"}, {"plane", "✈"}, {"bed", "🛏"}, {"coffee", "☕"}
    }

    ''' <summary>
    ''' Twelve of the IconMap keys. Presets also use keys outside this list, such as "pharmacy",
    ''' "tooth", "fuel" and "coffee"; those still resolve through IconMap.
    ''' </summary>
    Public ReadOnly AllIconNames As String() =
        {"generic", "shop", "vehicle", "medical", "restaurant", "education", "sport", "legal", "animal", "beauty", "repair", "lodging"}

    ''' <summary>
    ''' Does a lookup with a fallback. The fallback depends on IconMap always containing "generic";
    ''' removing that entry makes unknown names throw KeyNotFoundException.
    ''' </summary>
    Public Function GetEmoji(iconName As String) As String
        If IconMap.ContainsKey(iconName) Then Return IconMap(iconName)
        Return IconMap("generic")
    End Function
End Module

Public Module CategoryColors
    ''' <summary>
    ''' Twelve colors, cycled by GetColor.
    ''' </summary>
    Public ReadOnly Palette As String() =
        {"#6366f1", "#ef4444", "#10b981", "#f59e0b", "#0ea5e9", "#a855f7",
         "#ec4899", "#14b8a6", "#f97316", "#06b6d4", "#84cc16", "#e11d48"}

    ''' <summary>
    ''' Wraps the index with Mod, so 13 Mod 12 = 1 selects the second color. VB's Mod keeps the sign
    ''' of the dividend: -1 Mod 12 is -1, an index the array does not have. Callers therefore need a
    ''' non-negative index.
    ''' </summary>
    Public Function GetColor(index As Integer) As String
        Return Palette(index Mod Palette.Length)
    End Function
End Module

''' <summary>
''' The preset packs are built once, when the module is first used. The CategoryData objects inside
''' them are the same instances on every read of AllPacks. Editing a preset object in place changes
''' it for every later reader, so a caller who wants an editable category must create its own
''' object.
''' </summary>
Public Module CategoryPresets

    ''' <summary>
    ''' Eight packs. Each preset leaves Id, SortOrder and IsEnabled at their defaults and sets its
    ''' color directly rather than through GetColor; the Cafés color is not in Palette. Every preset
    ''' Name has a FrenchMap entry, and every Icon is an IconMap key.
    ''' </summary>
    Public ReadOnly AllPacks As PresetPack() = {
        New PresetPack With {.NameKey = "pack_health", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Pharmacies", .OsmTag = "amenity=pharmacy;healthcare=pharmacy", .Color = "#6366f1", .Icon = "pharmacy"},
            New CategoryData With {.Name = "Hospitals", .OsmTag = "amenity=hospital", .Color = "#ef4444", .Icon = "hospital"},
            New CategoryData With {.Name = "Clinics", .OsmTag = "amenity=clinic;amenity=doctors;healthcare=clinic;healthcare=doctor", .Color = "#10b981", .Icon = "medical"},
            New CategoryData With {.Name = "Dentists", .OsmTag = "amenity=dentist;healthcare=dentist", .Color = "#0ea5e9", .Icon = "tooth"},
            New CategoryData With {.Name = "Veterinaries", .OsmTag = "amenity=veterinary", .Color = "#a855f7", .Icon = "animal"},
            New CategoryData With {.Name = "Opticians", .OsmTag = "shop=optician;healthcare=optometrist", .Color = "#06b6d4", .Icon = "medical"}
        }},
        New PresetPack With {.NameKey = "pack_food", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Restaurants", .OsmTag = "amenity=restaurant", .Color = "#f59e0b", .Icon = "restaurant"},
            New CategoryData With {.Name = "Fast Food", .OsmTag = "amenity=fast_food", .Color = "#f97316", .Icon = "restaurant"},
            New CategoryData With {.Name = "Cafés", .OsmTag = "amenity=cafe", .Color = "#92400e", .Icon = "coffee"},
            New CategoryData With {.Name = "Bars & Pubs", .OsmTag = "amenity=bar;amenity=pub", .Color = "#a855f7", .Icon = "restaurant"},
            New CategoryData With {.Name = "Bakeries", .OsmTag = "shop=bakery", .Color = "#ec4899", .Icon = "shop"},
            New CategoryData With {.Name = "Supermarkets", .OsmTag = "shop=supermarket;shop=grocery", .Color = "#10b981", .Icon = "shop"}
        }},
        New PresetPack With {.NameKey = "pack_retail", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Convenience Stores", .OsmTag = "shop=convenience", .Color = "#10b981", .Icon = "shop"},
            New CategoryData With {.Name = "Clothing", .OsmTag = "shop=clothes;shop=fashion", .Color = "#ec4899", .Icon = "shop"},
            New CategoryData With {.Name = "Electronics", .OsmTag = "shop=electronics;shop=computer", .Color = "#0ea5e9", .Icon = "shop"},
            New CategoryData With {.Name = "Hardware", .OsmTag = "shop=hardware;shop=doityourself", .Color = "#f97316", .Icon = "repair"},
            New CategoryData With {.Name = "Furniture", .OsmTag = "shop=furniture", .Color = "#a855f7", .Icon = "shop"},
            New CategoryData With {.Name = "Department Stores", .OsmTag = "shop=department_store;shop=mall", .Color = "#6366f1", .Icon = "shop"}
        }},
        New PresetPack With {.NameKey = "pack_services", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Banks", .OsmTag = "amenity=bank", .Color = "#10b981", .Icon = "shop"},
            New CategoryData With {.Name = "Post Offices", .OsmTag = "amenity=post_office", .Color = "#f59e0b", .Icon = "shop"},
            New CategoryData With {.Name = "Notaries / Lawyers", .OsmTag = "office=lawyer;office=notary", .Color = "#6366f1", .Icon = "legal"},
            New CategoryData With {.Name = "Insurance", .OsmTag = "office=insurance", .Color = "#0ea5e9", .Icon = "legal"},
            New CategoryData With {.Name = "Real Estate", .OsmTag = "office=estate_agent", .Color = "#ec4899", .Icon = "shop"},
            New CategoryData With {.Name = "Accountants", .OsmTag = "office=accountant", .Color = "#a855f7", .Icon = "legal"}
        }},
        New PresetPack With {.NameKey = "pack_education", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Schools", .OsmTag = "amenity=school", .Color = "#6366f1", .Icon = "education"},
            New CategoryData With {.Name = "Kindergartens", .OsmTag = "amenity=kindergarten", .Color = "#ec4899", .Icon = "education"},
            New CategoryData With {.Name = "Universities", .OsmTag = "amenity=university;amenity=college", .Color = "#0ea5e9", .Icon = "education"},
            New CategoryData With {.Name = "Libraries", .OsmTag = "amenity=library", .Color = "#f59e0b", .Icon = "education"},
            New CategoryData With {.Name = "Daycares", .OsmTag = "amenity=childcare", .Color = "#10b981", .Icon = "education"}
        }},
        New PresetPack With {.NameKey = "pack_automotive", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Car Dealers", .OsmTag = "shop=car", .Color = "#6366f1", .Icon = "vehicle"},
            New CategoryData With {.Name = "Garages / Repair", .OsmTag = "shop=car_repair", .Color = "#f97316", .Icon = "repair"},
            New CategoryData With {.Name = "Car Wash", .OsmTag = "amenity=car_wash", .Color = "#0ea5e9", .Icon = "vehicle"},
            New CategoryData With {.Name = "Gas Stations", .OsmTag = "amenity=fuel", .Color = "#ef4444", .Icon = "fuel"},
            New CategoryData With {.Name = "Car Rental", .OsmTag = "amenity=car_rental", .Color = "#10b981", .Icon = "vehicle"},
            New CategoryData With {.Name = "Tire Shops", .OsmTag = "shop=tyres", .Color = "#a855f7", .Icon = "repair"}
        }},
        New PresetPack With {.NameKey = "pack_leisure", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Gyms / Fitness", .OsmTag = "leisure=fitness_centre;amenity=gym", .Color = "#ef4444", .Icon = "sport"},
            New CategoryData With {.Name = "Parks", .OsmTag = "leisure=park", .Color = "#10b981", .Icon = "tree"},
            New CategoryData With {.Name = "Swimming Pools", .OsmTag = "leisure=swimming_pool;amenity=swimming_pool", .Color = "#0ea5e9", .Icon = "sport"},
            New CategoryData With {.Name = "Cinemas", .OsmTag = "amenity=cinema", .Color = "#a855f7", .Icon = "generic"},
            New CategoryData With {.Name = "Sports Centres", .OsmTag = "leisure=sports_centre", .Color = "#f59e0b", .Icon = "sport"}
        }},
        New PresetPack With {.NameKey = "pack_tourism", .Categories = New List(Of CategoryData) From {
            New CategoryData With {.Name = "Hotels", .OsmTag = "tourism=hotel", .Color = "#6366f1", .Icon = "lodging"},
            New CategoryData With {.Name = "Motels", .OsmTag = "tourism=motel", .Color = "#0ea5e9", .Icon = "bed"},
            New CategoryData With {.Name = "B&Bs / Guest Houses", .OsmTag = "tourism=guest_house;tourism=bed_and_breakfast", .Color = "#ec4899", .Icon = "lodging"},
            New CategoryData With {.Name = "Campgrounds", .OsmTag = "tourism=camp_site", .Color = "#10b981", .Icon = "tree"},
            New CategoryData With {.Name = "Attractions", .OsmTag = "tourism=attraction;tourism=museum", .Color = "#f59e0b", .Icon = "generic"}
        }}
    }

    ''' <summary>
    ''' Groups presets under NameKey, a key string such as "pack_health" rather than display text.
    ''' Categories has no initializer and is Nothing unless assigned. Every entry in AllPacks
    ''' assigns it.
    ''' </summary>
    Public Class PresetPack
        Public Property NameKey As String = ""
        Public Property Categories As List(Of CategoryData)
    End Class
End Module
