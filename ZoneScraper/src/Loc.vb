''' <summary>
''' Holds every user-facing text of the program in English and French and hands out the one for the
''' current language. InitStrings fills a table keyed by text key, then by language code, and it
''' runs once from the module's shared constructor before any member is used. T looks up a key in
''' the current language and TF also fills in placeholders. Setting Language stores a normalized
''' code that all later lookups read, then raises LanguageChanged so listeners can refresh their
''' text. All state is shared module-wide, so a language change affects every caller at once.
''' </summary>
Public Module Loc
    Public Delegate Sub LanguageChangedEventHandler(newLang As String)
    ''' <summary>
    ''' Raised each time Language is assigned, even when the value does not change, and always
    ''' carries the normalized code "en" or "fr".
    ''' </summary>
    Public Event LanguageChanged As LanguageChangedEventHandler

    ''' <summary>
    ''' Current language code, read by T on every lookup; it starts as "en" and the setter never
    ''' stores anything else but "en" or "fr".
    ''' </summary>
    Private _lang As String = "en"
    ''' <summary>
    ''' Maps a text key to a map from language code to text. ReadOnly fixes only the outer
    ''' dictionary reference, and Add still replaces entries inside it.
    ''' </summary>
    Private ReadOnly _strings As New Dictionary(Of String, Dictionary(Of String, String))()

    ''' <summary>
    ''' A module's Sub New is shared and runs before the first access to any member, so the table is
    ''' full before the first call to T.
    ''' </summary>
    Sub New()
        InitStrings()
    End Sub

    Public Property Language As String
        Get
            Return _lang
        End Get
        Set(value As String)
            ' Any value other than "fr" in any casing falls back to English; for example "FR"
            ' gives "fr", while "de", "" or Nothing give "en".
            _lang = If(value?.ToLower() = "fr", "fr", "en")
            ' The event fires after _lang is stored, so handlers that call T already get the new
            ' language.
            RaiseEvent LanguageChanged(_lang)
        End Set
    End Property

    ''' <summary>
    ''' Looks up the key, then tries the current language, then English, and returns the first
    ''' match; the English step only matters for entries that lack the current language.
    ''' </summary>
    Public Function T(key As String) As String
        If _strings.ContainsKey(key) Then
            If _strings(key).ContainsKey(_lang) Then
                Return _strings(key)(_lang)
            End If
            If _strings(key).ContainsKey("en") Then
                Return _strings(key)("en")
            End If
        End If
        ' An unknown key comes back unchanged, e.g. T("missing") returns "missing", so a mistyped
        ' key shows up on screen instead of throwing.
        Return key
    End Function

    ''' <summary>
    ''' Formats the translated template with the given arguments, e.g. TF("places_count", 12) gives
    ''' "12 places" in English and "12 lieux" in French.
    ''' </summary>
    Public Function TF(key As String, ParamArray args As Object()) As String
        Try
            Return String.Format(T(key), args)
        Catch
            Return T(key)
        End Try
    End Function

    Private Sub Add(key As String, en As String, fr As String)
        ' Assigning by index replaces an existing key, so if a key is added twice the later call
        ' wins.
        _strings(key) = New Dictionary(Of String, String) From {{"en", en}, {"fr", fr}}
    End Sub

    ''' <summary>
    ''' Each call gives both languages, even where the text is the same, so every key resolves in
    ''' either language without falling back to English.
    ''' </summary>
    Private Sub InitStrings()
        ' App
        Add("app_title", "Zone Scraper Pro", "Zone Scraper Pro")
        Add("app_subtitle", "Universal Territory Mapper", "Cartographe de territoire universel")
        Add("search_all_zones", "Search all zones", "Rechercher toutes les zones")
        Add("excel", "Excel", "Excel")
        Add("save", "Save", "Sauvegarder")
        Add("save_as", "Save as...", "Sauvegarder sous...")
        Add("new_map_prompt", "New map name:", "Nom de la nouvelle carte:")
        Add("new_map_title", "New Map", "Nouvelle Carte")
        ' The {0} placeholder is meant to be filled through TF; T alone returns the braces as they
        ' are.
        Add("new_map_default", "Map {0}", "Carte {0}")
        Add("language", "Language", "Langue")
        ' Category bar
        Add("categories_header", "CATEGORIES (GLOBAL)", "CATÉGORIES (GLOBAL)")
        Add("no_categories", "No categories configured", "Aucune catégorie configurée")
        Add("add_categories", "+ Add Categories", "+ Ajouter des catégories")
        Add("manage_categories", "Manage...", "Gérer...")
        Add("all", "All", "Tout")
        Add("none", "None", "Aucun")
        ' Sidebar
        Add("zones_header", "ZONES", "ZONES")
        Add("add_zone", "+ Add", "+ Ajouter")
        Add("zone_default_name", "Zone {0}", "Zone {0}")
        Add("drawing_in_progress", "Drawing in progress...", "En cours de dessin...")
        Add("no_zone_drawn", "No zone drawn", "Aucune zone dessinée")
        Add("draw", "Draw", "Dessiner")
        Add("redraw", "Redraw", "Redessiner")
        Add("search", "Search", "Rechercher")
        Add("zoom", "Zoom", "Zoom")
        Add("finish", "Finish", "Terminer")
        Add("cancel", "Cancel", "Annuler")
        Add("search_city", "Search city", "Chercher ville")
        Add("city_prompt", "City name:", "Nom de la ville:")
        Add("city_title", "Search City", "Chercher ville")
        Add("saved_maps_header", "SAVED MAPS", "CARTES SAUVÉES")
        Add("new_map", "+ New Map", "+ Nouvelle carte")
        ' Results
        Add("results_header", "Results", "Résultats")
        Add("places_count", "{0} places", "{0} lieux")
        Add("export", "Export", "Exporter")
        Add("all_tab", "All ({0})", "Tous ({0})")
        Add("filter_placeholder", "Filter...", "Filtrer...")
        ' Progress & status
        Add("searching", "Searching...", "Recherche...")
        ' Needs three arguments in the order {0}, {1}, {2}; with fewer, TF returns this template
        ' unformatted.
        Add("search_zone_progress", "Zone {0}/{1}: {2}...", "Zone {0}/{1}: {2}...")
        Add("geocoding_progress", "Geocoding {0}: {1} addresses...", "Géocodage {0}: {1} adresses...")
        Add("search_results", "{0} results in {1} zones", "{0} résultats dans {1} zones")
        Add("search_single_results", "{0} results — {1}", "{0} résultats — {1}")
        Add("cancelled", "Cancelled", "Annulé")
        Add("cancelling", "Cancelling...", "Annulation...")
        Add("ready", "Ready", "Prêt")
        Add("create_map_first", "Create a map with zones first.", "Créez une carte avec des zones.")
        Add("draw_polygon_first", "Draw at least one polygon.", "Dessinez au moins un polygone.")
        Add("draw_polygon_zone_first", "Draw a polygon first.", "Dessinez d'abord un polygone.")
        Add("searching_city", "Searching: {0}...", "Recherche: {0}...")
        Add("city_not_found", "City not found: {0}", "Ville non trouvée: {0}")
        Add("no_polygon_for_city", "No polygon for: {0}", "Pas de polygone pour: {0}")
        Add("zone_loaded", "Zone loaded: {0}", "Zone chargée: {0}")
        Add("zone_defined", "Zone defined — {0} points", "Zone définie — {0} points")
        Add("polygon_read_error", "Polygon read error", "Erreur de lecture du polygone")
        Add("drawing_cancelled", "Drawing cancelled", "Dessin annulé")
        Add("create_new_map", "Create a new map", "Créez une nouvelle carte")
        ' Tooltips & dialogs
        Add("draw_zone_btn", "Draw Zone", "Dessiner Zone")
        Add("clear_zone_btn", "Clear zone", "Effacer zone")
        Add("zones_displayed", "zones displayed", "zones affichées")
        Add("search_in_progress", "Search in progress...", "Recherche en cours...")
        Add("no_name", "No name", "Sans nom")
        Add("draw_instructions", "Draw on the map, double-click to finish: {0}", "Dessinez sur la carte, double-cliquez pour terminer: {0}")
        Add("confirm", "Confirm", "Confirmer")
        Add("error", "Error", "Erreur")
        ' A doubled quote inside a VB string literal is a single quote mark, so the English text
        ' reads Delete "Zone 1"? and the French puts a space before the question mark.
        Add("delete_zone_confirm", "Delete ""{0}""?", "Supprimer ""{0}"" ?")
        ' This text is identical to delete_zone_confirm but keeps its own key, so either one can
        ' change without affecting the other.
        Add("delete_map_confirm", "Delete ""{0}""?", "Supprimer ""{0}"" ?")
        Add("no_results_to_export", "No results to export.", "Aucun résultat à exporter.")
        Add("saved_status", "Saved: {0}", "Sauvegardé: {0}")
        Add("save_as_prompt", "New name:", "Nouveau nom:")
        Add("save_as_title", "Save As", "Sauvegarder sous")
        ' The text begins with a space so it can be placed directly after a name, e.g. "Map 1"
        ' becomes "Map 1 (copy)".
        Add("copy_suffix", " (copy)", " (copie)")
        Add("exported_status", "Exported: {0}", "Exporté: {0}")
        Add("open_file", "Open file?", "Ouvrir le fichier ?")
        Add("export_title", "Export", "Export")
        Add("webview_error", "WebView2 error:", "Erreur WebView2:")
        ' Search service errors
        Add("overpass_all_failed", "All Overpass servers failed. Try a smaller zone.", "Tous les serveurs Overpass ont échoué. Essayez avec une zone plus petite.")
        ' {0} is the server and {1} is what it returned, so the arguments must come in that order.
        Add("overpass_server_returned", "Server {0} returned {1}", "Serveur {0} a retourné {1}")
        Add("overpass_timeout", "Timeout on {0}", "Timeout sur {0}")
        Add("overpass_network_error", "Network error on {0}: {1}", "Erreur réseau sur {0}: {1}")
        Add("parse_error", "Error parsing results: {0}", "Erreur lors du parsing des résultats: {0}")
        ' Excel export
        Add("excel_all_results", "All Results", "Tous les résultats")
        Add("excel_all_places", "All places — {0}", "Tous les établissements — {0}")
        ' The date comes first and the result count second.
        Add("excel_exported_on", "Exported on {0} — {1} results", "Exporté le {0} — {1} résultats")
        Add("excel_summary", "Summary", "Sommaire")
        Add("excel_summary_title", "Summary — {0}", "Sommaire — {0}")
        Add("excel_zone", "Zone", "Zone")
        Add("excel_total", "TOTAL", "TOTAL")
        Add("excel_export_date", "Export date:", "Date d'exportation:")
        Add("excel_source", "Source:", "Source:")
        ' These excel_col_ keys are separate from the col_ keys further down: the English matches
        ' for several columns, but the French differs, e.g. "Téléphone" here against "Tél." under
        ' col_phone.
        Add("excel_col_num", "#", "#")
        Add("excel_col_zone", "Zone", "Zone")
        Add("excel_col_category", "Category", "Catégorie")
        Add("excel_col_name", "Name", "Nom")
        Add("excel_col_address", "Address", "Adresse")
        Add("excel_col_city", "City", "Ville")
        Add("excel_col_postal", "Postal Code", "Code Postal")
        Add("excel_col_phone", "Phone", "Téléphone")
        Add("excel_col_email", "Email", "Courriel")
        Add("excel_col_website", "Website", "Site Web")
        Add("excel_col_hours", "Hours", "Heures")
        Add("excel_col_lat", "Latitude", "Latitude")
        Add("excel_col_lng", "Longitude", "Longitude")
        Add("excel_col_maps", "Google Maps", "Google Maps")
        Add("excel_view_on_maps", "View on Maps", "Voir sur Maps")
        ' Category Manager
        Add("cat_manager_title", "Category Manager", "Gestionnaire de catégories")
        Add("cat_active_categories", "Active Categories", "Catégories actives")
        Add("cat_preset_packs", "Preset Packs", "Packs prédéfinis")
        Add("cat_custom_category", "Custom Category", "Catégorie personnalisée")
        Add("cat_name", "Name:", "Nom:")
        Add("cat_name_hint", "e.g. Pet stores, Hair salons...", "ex: Animaleries, Salons coiffure...")
        Add("cat_osm_tag", "OSM Tag:", "Tag OSM:")
        Add("cat_osm_hint", "e.g. shop=pet, shop=hairdresser...", "ex: shop=pet, shop=hairdresser...")
        Add("cat_osm_link", "Browse tags on wiki.openstreetmap.org", "Parcourir les tags sur wiki.openstreetmap.org")
        Add("cat_color", "Color:", "Couleur:")
        Add("cat_icon", "Icon:", "Icône:")
        Add("cat_add_btn", "Add Category", "Ajouter la catégorie")
        Add("cat_close_btn", "Close", "Fermer")
        Add("cat_delete_confirm", "Remove category ""{0}""?", "Supprimer la catégorie ""{0}"" ?")
        Add("cat_name_required", "Name and OSM tag are required.", "Le nom et le tag OSM sont requis.")
        Add("cat_already_exists", "A category with this tag already exists.", "Une catégorie avec ce tag existe déjà.")
        Add("cat_pack_added", "Pack ""{0}"" added ({1} categories)", "Pack ""{0}"" ajouté ({1} catégories)")
        Add("cat_no_new_in_pack", "All categories from this pack already exist.", "Toutes les catégories de ce pack existent déjà.")
        ' Preset pack names
        Add("pack_health", "Health", "Santé")
        Add("pack_food", "Food & Dining", "Restauration")
        Add("pack_retail", "Retail", "Commerce")
        Add("pack_services", "Professional Services", "Services professionnels")
        Add("pack_education", "Education", "Éducation")
        Add("pack_automotive", "Automotive", "Automobile")
        Add("pack_leisure", "Leisure & Sports", "Loisirs & Sports")
        Add("pack_tourism", "Tourism", "Tourisme")
        ' Icon display names
        Add("icon_generic", "Generic", "Générique")
        Add("icon_shop", "Shop", "Commerce")
        Add("icon_vehicle", "Vehicle", "Véhicule")
        Add("icon_medical", "Medical", "Médical")
        Add("icon_restaurant", "Restaurant", "Restaurant")
        Add("icon_education", "Education", "Éducation")
        Add("icon_sport", "Sport", "Sport")
        Add("icon_legal", "Legal", "Juridique")
        Add("icon_animal", "Animal", "Animal")
        Add("icon_beauty", "Beauty", "Beauté")
        Add("icon_repair", "Repair", "Réparation")
        Add("icon_lodging", "Lodging", "Hébergement")
        ' ── Result Detail ──
        ' Column headers
        Add("col_name", "Name", "Nom")
        Add("col_address", "Address", "Adresse")
        Add("col_city", "City", "Ville")
        Add("col_phone", "Phone", "Tél.")
        Add("col_email", "Email", "Courriel")
        Add("col_website", "Website", "Site web")
        Add("col_zone", "Zone", "Zone")
        ' Context menu
        Add("ctx_copy_name", "Copy name", "Copier le nom")
        Add("ctx_copy_phone", "Copy phone", "Copier le téléphone")
        Add("ctx_copy_email", "Copy email", "Copier le courriel")
        Add("ctx_open_website", "Open website", "Ouvrir le site web")
        Add("ctx_open_maps", "Open in Google Maps", "Ouvrir dans Google Maps")
        Add("ctx_copy_row", "Copy row (tab-separated)", "Copier la ligne (tab)")
        ' Prospect statuses
        Add("status_new", "New", "Nouveau")
        Add("status_contacted", "Contacted", "Contacté")
        Add("status_lead", "Lead", "Prospect")
        Add("status_client", "Client", "Client")
        ' The English "Skip" becomes the French "Ignoré" rather than a literal translation.
        Add("status_skip", "Skip", "Ignoré")
        Add("col_status", "Status", "Statut")
        Add("col_notes", "Notes", "Notes")
        ' Detail panel
        Add("detail_title", "Business Details", "Détails de l'entreprise")
        Add("detail_copy_all", "Copy All", "Tout copier")
        Add("detail_open_maps", "Google Maps", "Google Maps")
        Add("detail_open_website", "Open Website", "Ouvrir le site")
        ' Coverage stats
        Add("stats_title", "Coverage Statistics", "Statistiques de couverture")
        Add("stats_total", "Total places", "Total des lieux")
        Add("stats_with_phone", "With phone", "Avec téléphone")
        Add("stats_with_email", "With email", "Avec courriel")
        Add("stats_with_website", "With website", "Avec site web")
        Add("stats_with_address", "With address", "Avec adresse")
        ' CSV import/export
        Add("csv_export", "CSV", "CSV")
        Add("csv_imported", "Imported {0} places", "Importé {0} lieux")
        ' Duplicate detection
        Add("duplicates_found", "{0} potential duplicates found", "{0} doublons potentiels trouvés")
        Add("duplicates_none", "No duplicates found", "Aucun doublon trouvé")
        Add("duplicates_title", "Duplicate Detection", "Détection de doublons")
        ' The count goes in {0}; the question mark makes this a confirmation text rather than a
        ' status line.
        Add("duplicates_remove", "Remove {0} duplicates?", "Supprimer {0} doublons?")
        Add("export_filtered", "Export filtered ({0})", "Exporter filtré ({0})")
        Add("export_all", "Export all ({0})", "Exporter tout ({0})")
        ' Website contact enrichment
        Add("enriching_contacts", "Enriching contacts: {0}...", "Enrichissement des contacts: {0}...")
        ' {0} is the number processed and {1} the total.
        Add("enriching_progress", "Enriching contacts {0}/{1}...", "Enrichissement {0}/{1}...")
        Add("enriched_results", "Enriched {0} places with new contact info", "Enrichi {0} lieux avec de nouvelles coordonnées")
        Add("enriched_none", "No new contact info found from websites", "Aucune nouvelle coordonnée trouvée sur les sites web")
    End Sub
End Module
