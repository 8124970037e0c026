''' <summary>
''' Holds the shared interface state for the main form and the default tables that seed it. It also
''' builds the form's tabs, menus and search list from the JustDealsDataset tables "Tabs",
''' "SearchColumns" and "Searches". SelectedTab links the pieces: ShowTabs selects the page whose
''' trimmed title matches it, and LoadGrid shows only the searches whose Tab column equals it. Each
''' list item's Tag carries its search Key, and the menu handlers use that Key to find the row
''' again. ShowColumns and LoadGrid must see the same SearchColumns rows, because LoadGrid creates
''' one cell per row and DrawGridLine writes to those cells by row index. CleanupOnExit copies the
''' live column widths back into the dataset before the database is saved.
''' </summary>
Module GUI

    ''' <summary>
    ''' Compared with the "Tab" column of Searches rows and with trimmed tab page titles, so it must
    ''' hold the bare tab name without the padding ShowTabs adds to page titles.
    ''' </summary>
    Public SelectedTab As String
    ''' <summary>
    ''' True only while ShowTabs clears and repopulates the tab pages and menus. It is reset before
    ''' ShowTabs sets the selected page, so that final selection change happens with it False.
    ''' </summary>
    Public ChangingTabs As Boolean
    Private TimeLeftColumn As Integer

    ''' <summary>
    ''' Win32 SetFocus under a different VB name. It returns the handle of the window that had focus
    ''' before, or zero on failure.
    ''' </summary>
    Public Declare Function SetFocusAPI Lib "user32.dll" Alias "SetFocus" (ByVal hWnd As IntPtr) As IntPtr


    ''' <summary>
    ''' Bound 4 gives five slots (0 to 4); each name shares its index with the width of the same
    ''' column in DefaultSearchColumnWidths. Widths are kept as text, like the Width values in the
    ''' SearchColumns table.
    ''' </summary>
    Public DefaultSearchColumnNames(4) As String
    Public DefaultSearchColumnWidths(4) As String

    ''' <summary>
    ''' Three parallel arrays with bound 8 (nine slots); index i in each describes the same results
    ''' column.
    ''' </summary>
    Public DefaultResultsColumnNames(8) As String
    Public DefaultResultsColumnWidths(8) As String
    Public DefaultResultsColumnAtStart(8) As Boolean

    ''' <summary>
    ''' Parallel arrays with bound 10 (eleven slots), pairing a region label with a host name at the
    ''' same index.
    ''' </summary>
    Public DefaultRegionNames(10) As String
    Public DefaultRegionURLs(10) As String

    ''' <summary>
    ''' Bound 225 gives 226 slots, each pairing a display name with its number string at the same
    ''' index in DefaultLocationNumber.
    ''' </summary>
    Public DefaultLocationName(225) As String
    Public DefaultLocationNumber(225) As String

    ''' <summary>
    ''' Fills both location arrays so that index i pairs a name with its number. Indices 0 to 5 form
    ''' a short list of common picks, and four of them appear again in the alphabetical run with the
    ''' same number. For example, index 2 and index 18 both hold "Australia" with "15", and index 1
    ''' and index 211 both hold "United States" with "1". A linear scan by name or by number
    ''' therefore reaches the short-list entry first.
    ''' </summary>
    Public Sub InitializeLocations()
        DefaultLocationName(0) = "Worldwide"
        DefaultLocationNumber(0) = ""
        DefaultLocationName(1) = "United States"
        DefaultLocationNumber(1) = "1"
        DefaultLocationName(2) = "Australia"
        DefaultLocationNumber(2) = "15"
        DefaultLocationName(3) = "Canada"
        DefaultLocationNumber(3) = "2"
        DefaultLocationName(4) = "United Kingdom"
        DefaultLocationNumber(4) = "3"
        DefaultLocationName(5) = "Any Country"
        DefaultLocationNumber(5) = "-15"

        ' The alphabetical run starts here at index 6. The numbers mostly rise with position but
        ' not always: APO/FPO at index 14 has "225", Micronesia has "226" and Reunion has "227",
        ' and some numbers such as "54" are skipped. A number can only be found by looking it up,
        ' never computed from the index.
        DefaultLocationName(6) = "Afghanistan"
        DefaultLocationNumber(6) = "4"
        DefaultLocationName(7) = "Albania"
        DefaultLocationNumber(7) = "5"
        DefaultLocationName(8) = "Algeria"
        DefaultLocationNumber(8) = "6"
        DefaultLocationName(9) = "American Samoa"
        DefaultLocationNumber(9) = "7"
        DefaultLocationName(10) = "Andorra"
        DefaultLocationNumber(10) = "8"
        DefaultLocationName(11) = "Angola"
        DefaultLocationNumber(11) = "9"
        DefaultLocationName(12) = "Anguilla"
        DefaultLocationNumber(12) = "10"
        DefaultLocationName(13) = "Antigua and Barbuda"
        DefaultLocationNumber(13) = "11"
        DefaultLocationName(14) = "APO/FPO"
        DefaultLocationNumber(14) = "225"
        DefaultLocationName(15) = "Argentina"
        DefaultLocationNumber(15) = "12"
        DefaultLocationName(16) = "Armenia"
        DefaultLocationNumber(16) = "13"
        DefaultLocationName(17) = "Aruba"
        DefaultLocationNumber(17) = "14"
        DefaultLocationName(18) = "Australia"
        DefaultLocationNumber(18) = "15"
        DefaultLocationName(19) = "Austria"
        DefaultLocationNumber(19) = "16"
        DefaultLocationName(20) = "Azerbaijan Republic"
        DefaultLocationNumber(20) = "17"
        DefaultLocationName(21) = "Bahamas"
        DefaultLocationNumber(21) = "18"
        DefaultLocationName(22) = "Bahrain"
        DefaultLocationNumber(22) = "19"
        DefaultLocationName(23) = "Bangladesh"
        DefaultLocationNumber(23) = "20"
        DefaultLocationName(24) = "Barbados"
        DefaultLocationNumber(24) = "21"
        DefaultLocationName(25) = "Belarus"
        DefaultLocationNumber(25) = "22"
        DefaultLocationName(26) = "Belgium"
        DefaultLocationNumber(26) = "23"
        DefaultLocationName(27) = "Belize"
        DefaultLocationNumber(27) = "24"
        DefaultLocationName(28) = "Benin"
        DefaultLocationNumber(28) = "25"
        DefaultLocationName(29) = "Bermuda"
        DefaultLocationNumber(29) = "26"
        DefaultLocationName(30) = "Bhutan"
        DefaultLocationNumber(30) = "27"
        DefaultLocationName(31) = "Bolivia"
        DefaultLocationNumber(31) = "28"
        DefaultLocationName(32) = "Bosnia and Herzegovina"
        DefaultLocationNumber(32) = "29"
        DefaultLocationName(33) = "Botswana"
        DefaultLocationNumber(33) = "30"
        DefaultLocationName(34) = "Brazil"
        DefaultLocationNumber(34) = "31"
        DefaultLocationName(35) = "British Virgin Islands"
        DefaultLocationNumber(35) = "32"
        DefaultLocationName(36) = "Brunei Darussalam"
        DefaultLocationNumber(36) = "33"
        DefaultLocationName(37) = "Bulgaria"
        DefaultLocationNumber(37) = "34"
        DefaultLocationName(38) = "Burkina Faso"
        DefaultLocationNumber(38) = "35"
        DefaultLocationName(39) = "Burma"
        DefaultLocationNumber(39) = "36"
        DefaultLocationName(40) = "Burundi"
        DefaultLocationNumber(40) = "37"
        DefaultLocationName(41) = "Cambodia"
        DefaultLocationNumber(41) = "38"
        DefaultLocationName(42) = "Cameroon"
        DefaultLocationNumber(42) = "39"
        DefaultLocationName(43) = "Canada"
        DefaultLocationNumber(43) = "2"
        DefaultLocationName(44) = "Cape Verde Islands"
        DefaultLocationNumber(44) = "40"
        DefaultLocationName(45) = "Cayman Islands"
        DefaultLocationNumber(45) = "41"
        DefaultLocationName(46) = "Central African Republic"
        DefaultLocationNumber(46) = "42"
        DefaultLocationName(47) = "Chad"
        DefaultLocationNumber(47) = "43"
        DefaultLocationName(48) = "Chile"
        DefaultLocationNumber(48) = "44"
        DefaultLocationName(49) = "China"
        DefaultLocationNumber(49) = "45"
        DefaultLocationName(50) = "Colombia"
        DefaultLocationNumber(50) = "46"
        DefaultLocationName(51) = "Comoros"
        DefaultLocationNumber(51) = "47"
        DefaultLocationName(52) = "Congo, Democratic Republic of the"
        DefaultLocationNumber(52) = "48"
        DefaultLocationName(53) = "Congo, Republic of the"
        DefaultLocationNumber(53) = "49"
        DefaultLocationName(54) = "Cook Islands"
        DefaultLocationNumber(54) = "50"
        DefaultLocationName(55) = "Costa Rica"
        DefaultLocationNumber(55) = "51"
        DefaultLocationName(56) = "Cote d Ivoire (Ivory Coast)"
        DefaultLocationNumber(56) = "52"
        DefaultLocationName(57) = "Croatia, Republic of"
        DefaultLocationNumber(57) = "53"
        DefaultLocationName(58) = "Cyprus"
        DefaultLocationNumber(58) = "55"
        DefaultLocationName(59) = "Czech Republic"
        DefaultLocationNumber(59) = "56"
        DefaultLocationName(60) = "Denmark"
        DefaultLocationNumber(60) = "57"
        DefaultLocationName(61) = "Djibouti"
        DefaultLocationNumber(61) = "58"
        DefaultLocationName(62) = "Dominica"
        DefaultLocationNumber(62) = "59"
        DefaultLocationName(63) = "Dominican Republic"
        DefaultLocationNumber(63) = "60"
        DefaultLocationName(64) = "Ecuador"
        DefaultLocationNumber(64) = "61"
        DefaultLocationName(65) = "Egypt"
        DefaultLocationNumber(65) = "62"
        DefaultLocationName(66) = "El Salvador"
        DefaultLocationNumber(66) = "63"
        DefaultLocationName(67) = "Equatorial Guinea"
        DefaultLocationNumber(67) = "64"
        DefaultLocationName(68) = "Eritrea"
        DefaultLocationNumber(68) = "65"
        DefaultLocationName(69) = "Estonia"
        DefaultLocationNumber(69) = "66"
        DefaultLocationName(70) = "Ethiopia"
        DefaultLocationNumber(70) = "67"
        DefaultLocationName(71) = "Falkland Islands (Islas Malvinas)"
        DefaultLocationNumber(71) = "68"
        DefaultLocationName(72) = "Fiji"
        DefaultLocationNumber(72) = "69"
        DefaultLocationName(73) = "Finland"
        DefaultLocationNumber(73) = "70"
        DefaultLocationName(74) = "France"
        DefaultLocationNumber(74) = "71"
        DefaultLocationName(75) = "French Guiana"
        DefaultLocationNumber(75) = "72"
        DefaultLocationName(76) = "French Polynesia"
        DefaultLocationNumber(76) = "73"
        DefaultLocationName(77) = "Gabon Republic"
        DefaultLocationNumber(77) = "74"
        DefaultLocationName(78) = "Gambia"
        DefaultLocationNumber(78) = "75"
        DefaultLocationName(79) = "Georgia"
        DefaultLocationNumber(79) = "76"
        DefaultLocationName(80) = "Germany"
        DefaultLocationNumber(80) = "77"
        DefaultLocationName(81) = "Ghana"
        DefaultLocationNumber(81) = "78"
        DefaultLocationName(82) = "Gibraltar"
        DefaultLocationNumber(82) = "79"
        DefaultLocationName(83) = "Greece"
        DefaultLocationNumber(83) = "80"
        DefaultLocationName(84) = "Greenland"
        DefaultLocationNumber(84) = "81"
        DefaultLocationName(85) = "Grenada"
        DefaultLocationNumber(85) = "82"
        DefaultLocationName(86) = "Guadeloupe"
        DefaultLocationNumber(86) = "83"
        DefaultLocationName(87) = "Guam"
        DefaultLocationNumber(87) = "84"
        DefaultLocationName(88) = "Guatemala"
        DefaultLocationNumber(88) = "85"
        DefaultLocationName(89) = "Guernsey"
        DefaultLocationNumber(89) = "86"
        DefaultLocationName(90) = "Guinea"
        DefaultLocationNumber(90) = "87"
        DefaultLocationName(91) = "Guinea-Bissau"
        DefaultLocationNumber(91) = "88"
        DefaultLocationName(92) = "Guyana"
        DefaultLocationNumber(92) = "89"
        DefaultLocationName(93) = "Haiti"
        DefaultLocationNumber(93) = "90"
        DefaultLocationName(94) = "Honduras"
        DefaultLocationNumber(94) = "91"
        DefaultLocationName(95) = "Hong Kong"
        DefaultLocationNumber(95) = "92"
        DefaultLocationName(96) = "Hungary"
        DefaultLocationNumber(96) = "93"
        DefaultLocationName(97) = "Iceland"
        DefaultLocationNumber(97) = "94"
        DefaultLocationName(98) = "India"
        DefaultLocationNumber(98) = "95"
        DefaultLocationName(99) = "Indonesia"
        DefaultLocationNumber(99) = "96"
        DefaultLocationName(100) = "Iran"
        DefaultLocationNumber(100) = "97"
        DefaultLocationName(101) = "Ireland"
        DefaultLocationNumber(101) = "99"
        DefaultLocationName(102) = "Israel"
        DefaultLocationNumber(102) = "100"
        DefaultLocationName(103) = "Italy"
        DefaultLocationNumber(103) = "101"
        DefaultLocationName(104) = "Jamaica"
        DefaultLocationNumber(104) = "102"
        DefaultLocationName(105) = "Jan Mayen"
        DefaultLocationNumber(105) = "103"
        DefaultLocationName(106) = "Japan"
        DefaultLocationNumber(106) = "104"
        DefaultLocationName(107) = "Jersey"
        DefaultLocationNumber(107) = "105"
        DefaultLocationName(108) = "Jordan"
        DefaultLocationNumber(108) = "106"
        DefaultLocationName(109) = "Kazakhstan"
        DefaultLocationNumber(109) = "107"
        DefaultLocationName(110) = "Kenya Coast Republic"
        DefaultLocationNumber(110) = "108"
        DefaultLocationName(111) = "Kiribati"
        DefaultLocationNumber(111) = "109"
        DefaultLocationName(112) = "Korea, South"
        DefaultLocationNumber(112) = "111"
        DefaultLocationName(113) = "Kuwait"
        DefaultLocationNumber(113) = "112"
        DefaultLocationName(114) = "Kyrgyzstan"
        DefaultLocationNumber(114) = "113"
        DefaultLocationName(115) = "Laos"
        DefaultLocationNumber(115) = "114"
        DefaultLocationName(116) = "Latvia"
        DefaultLocationNumber(116) = "115"
        DefaultLocationName(117) = "Lebanon"
        DefaultLocationNumber(117) = "116"
        DefaultLocationName(118) = "Liechtenstein"
        DefaultLocationNumber(118) = "120"
        DefaultLocationName(119) = "Lithuania"
        DefaultLocationNumber(119) = "121"
        DefaultLocationName(120) = "Luxembourg"
        DefaultLocationNumber(120) = "122"
        DefaultLocationName(121) = "Macau"
        DefaultLocationNumber(121) = "123"
        DefaultLocationName(122) = "Macedonia"
        DefaultLocationNumber(122) = "124"
        DefaultLocationName(123) = "Madagascar"
        DefaultLocationNumber(123) = "125"
        DefaultLocationName(124) = "Malawi"
        DefaultLocationNumber(124) = "126"
        DefaultLocationName(125) = "Malaysia"
        DefaultLocationNumber(125) = "127"
        DefaultLocationName(126) = "Maldives"
        DefaultLocationNumber(126) = "128"
        DefaultLocationName(127) = "Mali"
        DefaultLocationNumber(127) = "129"
        DefaultLocationName(128) = "Malta"
        DefaultLocationNumber(128) = "130"
        DefaultLocationName(129) = "Marshall Islands"
        DefaultLocationNumber(129) = "131"
        DefaultLocationName(130) = "Martinique"
        DefaultLocationNumber(130) = "132"
        DefaultLocationName(131) = "Mauritania"
        DefaultLocationNumber(131) = "133"
        DefaultLocationName(132) = "Mauritius"
        DefaultLocationNumber(132) = "134"
        DefaultLocationName(133) = "Mayotte"
        DefaultLocationNumber(133) = "135"
        DefaultLocationName(134) = "Mexico"
        DefaultLocationNumber(134) = "136"
        DefaultLocationName(135) = "Micronesia"
        DefaultLocationNumber(135) = "226"
        DefaultLocationName(136) = "Moldova"
        DefaultLocationNumber(136) = "137"
        DefaultLocationName(137) = "Monaco"
        DefaultLocationNumber(137) = "138"
        DefaultLocationName(138) = "Mongolia"
        DefaultLocationNumber(138) = "139"
        DefaultLocationName(139) = "Montserrat"
        DefaultLocationNumber(139) = "140"
        DefaultLocationName(140) = "Morocco"
        DefaultLocationNumber(140) = "141"
        DefaultLocationName(141) = "Mozambique"
        DefaultLocationNumber(141) = "142"
        DefaultLocationName(142) = "Namibia"
        DefaultLocationNumber(142) = "143"
        DefaultLocationName(143) = "Nauru"
        DefaultLocationNumber(143) = "144"
        DefaultLocationName(144) = "Nepal"
        DefaultLocationNumber(144) = "145"
        DefaultLocationName(145) = "Netherlands"
        DefaultLocationNumber(145) = "146"
        DefaultLocationName(146) = "Netherlands Antilles"
        DefaultLocationNumber(146) = "147"
        DefaultLocationName(147) = "New Caledonia"
        DefaultLocationNumber(147) = "148"
        DefaultLocationName(148) = "New Zealand"
        DefaultLocationNumber(148) = "149"
        DefaultLocationName(149) = "Nicaragua"
        DefaultLocationNumber(149) = "150"
        DefaultLocationName(150) = "Niger"
        DefaultLocationNumber(150) = "151"
        DefaultLocationName(151) = "Nigeria"
        DefaultLocationNumber(151) = "152"
        DefaultLocationName(152) = "Niue"
        DefaultLocationNumber(152) = "153"
        DefaultLocationName(153) = "Norway"
        DefaultLocationNumber(153) = "154"
        DefaultLocationName(154) = "Oman"
        DefaultLocationNumber(154) = "155"
        DefaultLocationName(155) = "Pakistan"
        DefaultLocationNumber(155) = "156"
        DefaultLocationName(156) = "Palau"
        DefaultLocationNumber(156) = "157"
        DefaultLocationName(157) = "Panama"
        DefaultLocationNumber(157) = "158"
        DefaultLocationName(158) = "Papua New Guinea"
        DefaultLocationNumber(158) = "159"
        DefaultLocationName(159) = "Paraguay"
        DefaultLocationNumber(159) = "160"
        DefaultLocationName(160) = "Peru"
        DefaultLocationNumber(160) = "161"
        DefaultLocationName(161) = "Philippines"
        DefaultLocationNumber(161) = "162"
        DefaultLocationName(162) = "Poland"
        DefaultLocationNumber(162) = "163"
        DefaultLocationName(163) = "Portugal"
        DefaultLocationNumber(163) = "164"
        DefaultLocationName(164) = "Puerto Rico"
        DefaultLocationNumber(164) = "165"
        DefaultLocationName(165) = "Qatar"
        DefaultLocationNumber(165) = "166"
        DefaultLocationName(166) = "Reunion"
        DefaultLocationNumber(166) = "227"
        DefaultLocationName(167) = "Romania"
        DefaultLocationNumber(167) = "167"
        DefaultLocationName(168) = "Russian Federation"
        DefaultLocationNumber(168) = "168"
        DefaultLocationName(169) = "Rwanda"
        DefaultLocationNumber(169) = "169"
        DefaultLocationName(170) = "Saint Helena"
        DefaultLocationNumber(170) = "170"
        DefaultLocationName(171) = "Saint Kitts-Nevis"
        DefaultLocationNumber(171) = "171"
        DefaultLocationName(172) = "Saint Lucia"
        DefaultLocationNumber(172) = "172"
        DefaultLocationName(173) = "Saint Pierre and Miquelon"
        DefaultLocationNumber(173) = "173"
        DefaultLocationName(174) = "Saint Vincent and the Grenadines"
        DefaultLocationNumber(174) = "174"
        DefaultLocationName(175) = "San Marino"
        DefaultLocationNumber(175) = "175"
        DefaultLocationName(176) = "Saudi Arabia"
        DefaultLocationNumber(176) = "176"
        DefaultLocationName(177) = "Senegal"
        DefaultLocationNumber(177) = "177"
        DefaultLocationName(178) = "Seychelles"
        DefaultLocationNumber(178) = "178"
        DefaultLocationName(179) = "Sierra Leone"
        DefaultLocationNumber(179) = "179"
        DefaultLocationName(180) = "Singapore"
        DefaultLocationNumber(180) = "180"
        DefaultLocationName(181) = "Slovakia"
        DefaultLocationNumber(181) = "181"
        DefaultLocationName(182) = "Slovenia"
        DefaultLocationNumber(182) = "182"
        DefaultLocationName(183) = "Solomon Islands"
        DefaultLocationNumber(183) = "183"
        DefaultLocationName(184) = "Somalia"
        DefaultLocationNumber(184) = "184"
        DefaultLocationName(185) = "South Africa"
        DefaultLocationNumber(185) = "185"
        DefaultLocationName(186) = "Spain"
        DefaultLocationNumber(186) = "186"
        DefaultLocationName(187) = "Sri Lanka"
        DefaultLocationNumber(187) = "187"
        DefaultLocationName(188) = "Suriname"
        DefaultLocationNumber(188) = "189"
        DefaultLocationName(189) = "Svalbard"
        DefaultLocationNumber(189) = "190"
        DefaultLocationName(190) = "Swaziland"
        DefaultLocationNumber(190) = "191"
        DefaultLocationName(191) = "Sweden"
        DefaultLocationNumber(191) = "192"
        DefaultLocationName(192) = "Switzerland"
        DefaultLocationNumber(192) = "193"
        DefaultLocationName(193) = "Syria"
        DefaultLocationNumber(193) = "194"
        DefaultLocationName(194) = "Tahiti"
        DefaultLocationNumber(194) = "195"
        DefaultLocationName(195) = "Taiwan"
        DefaultLocationNumber(195) = "196"
        DefaultLocationName(196) = "Tajikistan"
        DefaultLocationNumber(196) = "197"
        DefaultLocationName(197) = "Tanzania"
        DefaultLocationNumber(197) = "198"
        DefaultLocationName(198) = "Thailand"
        DefaultLocationNumber(198) = "199"
        DefaultLocationName(199) = "Togo"
        DefaultLocationNumber(199) = "200"
        DefaultLocationName(200) = "Tonga"
        DefaultLocationNumber(200) = "201"
        DefaultLocationName(201) = "Trinidad and Tobago"
        DefaultLocationNumber(201) = "202"
        DefaultLocationName(202) = "Tunisia"
        DefaultLocationNumber(202) = "203"
        DefaultLocationName(203) = "Turkey"
        DefaultLocationNumber(203) = "204"
        DefaultLocationName(204) = "Turkmenistan"
        DefaultLocationNumber(204) = "205"
        DefaultLocationName(205) = "Turks and Caicos Islands"
        DefaultLocationNumber(205) = "206"
        DefaultLocationName(206) = "Tuvalu"
        DefaultLocationNumber(206) = "207"
        DefaultLocationName(207) = "Uganda"
        DefaultLocationNumber(207) = "208"
        DefaultLocationName(208) = "Ukraine"
        DefaultLocationNumber(208) = "209"
        DefaultLocationName(209) = "United Arab Emirates"
        DefaultLocationNumber(209) = "210"
        DefaultLocationName(210) = "United Kingdom"
        DefaultLocationNumber(210) = "3"
        DefaultLocationName(211) = "United States"
        DefaultLocationNumber(211) = "1"
        DefaultLocationName(212) = "Uruguay"
        DefaultLocationNumber(212) = "211"
        DefaultLocationName(213) = "Uzbekistan"
        DefaultLocationNumber(213) = "212"
        DefaultLocationName(214) = "Vanuatu"
        DefaultLocationNumber(214) = "213"
        DefaultLocationName(215) = "Vatican City State"
        DefaultLocationNumber(215) = "214"
        DefaultLocationName(216) = "Venezuela"
        DefaultLocationNumber(216) = "215"
        DefaultLocationName(217) = "Vietnam"
        DefaultLocationNumber(217) = "216"
        DefaultLocationName(218) = "Virgin Islands (U.S.)"
        DefaultLocationNumber(218) = "217"
        DefaultLocationName(219) = "Wallis and Futuna"
        DefaultLocationNumber(219) = "218"
        DefaultLocationName(220) = "Western Sahara"
        DefaultLocationNumber(220) = "219"
        DefaultLocationName(221) = "Western Samoa"
        DefaultLocationNumber(221) = "220"
        DefaultLocationName(222) = "Yemen"
        DefaultLocationNumber(222) = "221"
        DefaultLocationName(223) = "Yugoslavia"
        DefaultLocationNumber(223) = "222"
        DefaultLocationName(224) = "Zambia"
        DefaultLocationNumber(224) = "223"
        ' Index 225 fills the last slot of the bound declared for both arrays, so another entry
        ' means raising that bound for both of them.
        DefaultLocationName(225) = "Zimbabwe"
        DefaultLocationNumber(225) = "224"

    End Sub

    ''' <summary>
    ''' Fills the region arrays so that each label shares its index with a host name. Some labels
    ''' group several countries under one host, as at indices 1 and 5.
    ''' </summary>
    Public Sub InitializeRegions()
        DefaultRegionNames(0) = "Australia"
        DefaultRegionURLs(0) = "ebay.com.au"

        DefaultRegionNames(1) = "Austria, Germany, Switzerland"
        DefaultRegionURLs(1) = "ebay.de"

        DefaultRegionNames(2) = "Belgium"
        DefaultRegionURLs(2) = "ebay.be"

        DefaultRegionNames(3) = "Canada"
        DefaultRegionURLs(3) = "ebay.ca"

        DefaultRegionNames(4) = "France"
        DefaultRegionURLs(4) = "ebay.fr"

        DefaultRegionNames(5) = "Ireland, Sweden, United Kingdom"
        DefaultRegionURLs(5) = "ebay.co.uk"

        DefaultRegionNames(6) = "Italy"
        DefaultRegionURLs(6) = "ebay.it"

        DefaultRegionNames(7) = "Netherlands"
        DefaultRegionURLs(7) = "ebay.nl"

        DefaultRegionNames(8) = "Spain"
        DefaultRegionURLs(8) = "es.ebay.com"

        DefaultRegionNames(9) = "Taiwan"
        DefaultRegionURLs(9) = "tw.ebay.com"

        ' Index 10 is the last slot of the bound-10 arrays.
        DefaultRegionNames(10) = "United States"
        DefaultRegionURLs(10) = "ebay.com"
    End Sub

    ''' <summary>
    ''' Seeds the default column layouts, storing widths as text. The search defaults match how
    ''' ShowColumns treats its first column: a blank title with only a width.
    ''' </summary>
    Public Sub InitializeDefaultColumns()

        ' Slot 0 is the untitled leading column. DrawGridLine only sets its image index and never
        ' writes text into it.
        DefaultSearchColumnNames(0) = ""
        DefaultSearchColumnWidths(0) = "20"
        ' Names at slots 1 to 4 must stay identical to the literals DrawGridLine tests
        ' ("Searches", "Best Price", "New Results", "Total Results"). A column with any other name
        ' is drawn with empty text.
        DefaultSearchColumnNames(1) = "Searches"
        DefaultSearchColumnWidths(1) = "498"
        DefaultSearchColumnNames(2) = "Best Price"
        DefaultSearchColumnWidths(2) = "90"
        DefaultSearchColumnNames(3) = "New Results"
        DefaultSearchColumnWidths(3) = "90"
        DefaultSearchColumnNames(4) = "Total Results"
        DefaultSearchColumnWidths(4) = "90"

        ' Every results column is flagged True in DefaultResultsColumnAtStart except Seller at
        ' slot 7.
        DefaultResultsColumnNames(0) = "Status"
        DefaultResultsColumnWidths(0) = "54"
        DefaultResultsColumnAtStart(0) = True
        DefaultResultsColumnNames(1) = "Item"
        DefaultResultsColumnWidths(1) = "85"
        DefaultResultsColumnAtStart(1) = True
        DefaultResultsColumnNames(2) = "Description"
        DefaultResultsColumnWidths(2) = "345"
        DefaultResultsColumnAtStart(2) = True
        DefaultResultsColumnNames(3) = "Price"
        DefaultResultsColumnWidths(3) = "83"
        DefaultResultsColumnAtStart(3) = True
        DefaultResultsColumnNames(4) = "BIN Price"
        DefaultResultsColumnWidths(4) = "83"
        DefaultResultsColumnAtStart(4) = True
        DefaultResultsColumnNames(5) = "Shipping"
        DefaultResultsColumnWidths(5) = "69"
        DefaultResultsColumnAtStart(5) = True
        DefaultResultsColumnNames(6) = "Total"
        DefaultResultsColumnWidths(6) = "83"
        DefaultResultsColumnAtStart(6) = True
        DefaultResultsColumnNames(7) = "Seller"
        DefaultResultsColumnWidths(7) = "90"
        DefaultResultsColumnAtStart(7) = False
        DefaultResultsColumnNames(8) = "Closes"
        DefaultResultsColumnWidths(8) = "115"
        DefaultResultsColumnAtStart(8) = True

    End Sub

    ''' <summary>
    ''' Runs each enabled search that belongs to the tab named by the clicked dropdown entry. It
    ''' passes the row's Key and False to Search. With no Searches rows at all, it only beeps.
    ''' </summary>
    Public Sub mnuSearchByTabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' ShowTabs attaches this handler to ToolStripMenuItem entries whose Text is the bare tab
        ' name, without the page-title padding. That lets Text be compared directly with the Tab
        ' column.
        Dim MenuItem As System.Windows.Forms.ToolStripMenuItem = sender
        Dim Name As String = MenuItem.Text
        Dim I As Integer

        If JustDealsDataset.Tables("Searches").Rows.Count = 0 Then
            Beep()
            Exit Sub
        End If

        'Wait if another search is in progress
        Do
            ' Keeps processing window messages while BusyFlag is set, so the form stays responsive
            ' during the wait. The flag is checked only after at least one pass.
            Application.DoEvents()
        Loop While BusyFlag

        ' Both searching flags are raised before the loop and lowered after it in reverse order,
        ' so they cover every Search call made for this tab.
        SetSearchingAuctions(True)
        Searching = True
        For I = 0 To JustDealsDataset.Tables("Searches").Rows.Count - 1
            ' Late-bound comparison between the row's object value and the menu text; a row passes
            ' only when its Tab equals the clicked name.
            If JustDealsDataset.Tables("Searches").Rows(I)("Tab") = Name Then
                ' Rows whose Enabled value is not True are skipped, even when they belong to the
                ' tab.
                If JustDealsDataset.Tables("Searches").Rows(I)("Enabled") = True Then
                    Search(CStr(JustDealsDataset.Tables("Searches").Rows(I)("Key")), False)
                End If
            End If
        Next I
        Searching = False
        SetSearchingAuctions(False)

    End Sub

    ''' <summary>
    ''' Moves every selected search to the tab named by the clicked menu item by writing that name
    ''' into the row's Tab column. If the target differs from the tab on screen, the item is also
    ''' taken out of the list, so the list keeps showing only searches of SelectedTab.
    ''' </summary>
    Public Sub mnuChangeTabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' With nothing selected there is nothing to move.
        If fMain.lstSearches.SelectedItems.Count = 0 Then Exit Sub

        Dim NewTabName As String = CType(sender, System.Windows.Forms.MenuItem).Text

        Dim I As Integer
        Dim SearchKey As String
        Dim Row As Integer

        ' Counts down because removing a selected item shifts the positions of those after it. For
        ' example, with three selected, removing position 2 leaves positions 0 and 1 unchanged for
        ' the next passes.
        For I = fMain.lstSearches.SelectedItems.Count - 1 To 0 Step -1

            ' The Tag holds the search Key that DrawGridLine stored on the item.
            SearchKey = CStr(fMain.lstSearches.SelectedItems(I).Tag)

            ' The value returned is used directly as a row position in the Searches table.
            Row = SeekRecord("Searches", "Key", SearchKey)
            JustDealsDataset.Tables("Searches").Rows(Row)("Tab") = NewTabName

            ' When the target is the tab already shown, the row is rewritten but the item stays in
            ' the list.
            If Not NewTabName = SelectedTab Then fMain.lstSearches.SelectedItems(I).Remove()

        Next I

    End Sub

    ''' <summary>
    ''' Rebuilds the tab pages, the change-tab menu and the search-by-tab dropdown from the Tabs
    ''' table, in table row order. It then reselects the page whose title matches SelectedTab, or
    ''' the first page when none matches.
    ''' </summary>
    Public Sub ShowTabs()
        Dim I As Integer

        ChangingTabs = True

        fMain.Tabs.TabPages.Clear()

        fMain.mnuSearchesChangeTab.MenuItems.Clear()

        ' The first four dropdown entries are fixed. Only entries at position 4 and above, the
        ' per-tab entries from an earlier call, are disposed. Counting down keeps each remaining
        ' position valid as entries go away.
        If fMain.SearchToolStripMenuItem1.DropDownItems.Count > 4 Then
            For I = fMain.SearchToolStripMenuItem1.DropDownItems.Count - 1 To 4 Step -1
                fMain.SearchToolStripMenuItem1.DropDownItems.Item(I).Dispose()
            Next I
        End If

        Dim Name As String

        Dim NewMenuItem As System.Windows.Forms.MenuItem
        Dim NewTab As System.Windows.Forms.TabPage

        Dim NewDropDown As System.Windows.Forms.ToolStripMenuItem
        ' Each Tabs row yields three objects sharing the same name: a change-tab menu item, a
        ' search-by-tab dropdown entry and a tab page. This keeps the three lists in the same
        ' order.
        For I = 0 To JustDealsDataset.Tables("Tabs").Rows.Count - 1

            Name = CStr(JustDealsDataset.Tables("Tabs").Rows(I)("Name"))
            NewMenuItem = New System.Windows.Forms.MenuItem(Name)
            fMain.mnuSearchesChangeTab.MenuItems.Add(NewMenuItem)
            AddHandler NewMenuItem.Click, AddressOf mnuChangeTabs_Click

            NewDropDown = New System.Windows.Forms.ToolStripMenuItem(Name)
            AddHandler NewDropDown.Click, AddressOf mnuSearchByTabs_Click
            fMain.SearchToolStripMenuItem1.DropDownItems.Add(NewDropDown)

            NewTab = New System.Windows.Forms.TabPage
            ' The title is padded with three spaces on each side. The selection loop below trims
            ' it before comparing, so "   Cameras   " still matches a SelectedTab of "Cameras".
            NewTab.Text = "   " & Name & "   "
            fMain.Tabs.TabPages.Add(NewTab)
            NewTab = Nothing

        Next I

        ChangingTabs = False

        ' Takes the first page whose trimmed title equals SelectedTab; if two tabs share a name,
        ' the earlier one wins.
        For I = 0 To fMain.Tabs.TabPages.Count - 1

            If fMain.Tabs.TabPages(I).Text.Trim() = SelectedTab Then
                fMain.Tabs.SelectedIndex = I
                Exit Sub
            End If

        Next I

        ' No page matched SelectedTab, so the first tab is shown.
        fMain.Tabs.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Rebuilds the search list's columns from the SearchColumns rows. Row 0 always becomes an
    ''' untitled column: only its width is used and its stored name is ignored. The table must hold
    ''' at least one row, since Rows(0) is read unconditionally.
    ''' </summary>
    Public Sub ShowColumns()

        fMain.lstSearches.Columns.Clear()

        Dim NewColumn As New System.Windows.Forms.ColumnHeader()
        NewColumn.Text = ""
        ' Width is parsed with CInt, so the stored text must be numeric, such as "20".
        NewColumn.Width = CInt(JustDealsDataset.Tables("SearchColumns").Rows(0)("Width"))

        fMain.lstSearches.Columns.Add(NewColumn)
        NewColumn = Nothing

        Dim I As Integer
        Dim Name, Width As String

        ' The remaining rows become titled columns in table order, so column i in the list matches
        ' row i in SearchColumns, which DrawGridLine relies on.
        For I = 1 To JustDealsDataset.Tables("SearchColumns").Rows.Count - 1

            Name = CStr(JustDealsDataset.Tables("SearchColumns").Rows(I)("Name"))
            Width = CStr(JustDealsDataset.Tables("SearchColumns").Rows(I)("Width"))

            NewColumn = New System.Windows.Forms.ColumnHeader()
            NewColumn.Text = Name
            NewColumn.Width = CInt(Width)
            fMain.lstSearches.Columns.Add(NewColumn)
            NewColumn = Nothing

        Next I

    End Sub

    ''' <summary>
    ''' Replaces the SearchColumns table with the list's current columns, in their collection order.
    ''' Together with ShowColumns this round-trips titles and widths.
    ''' </summary>
    Public Sub SaveSearchColumnWidths()

        ' Clearing first leaves exactly one row per current column, with no stale rows from an
        ' earlier layout.
        JustDealsDataset.Tables("SearchColumns").Rows.Clear()

        Dim I As Integer
        Dim Name, Width As String
        Dim NewRow As System.Data.DataRow

        For I = 0 To fMain.lstSearches.Columns.Count - 1

            Name = fMain.lstSearches.Columns(I).Text
            ' Stored as text, matching the CInt parse in ShowColumns; a width of 498 is saved as
            ' "498".
            Width = fMain.lstSearches.Columns(I).Width.ToString
            ' The untitled leading column is saved as "Status". ShowColumns ignores the name of
            ' row 0, so the header comes back blank on reload.
            If Name = "" Then Name = "Status"

            NewRow = JustDealsDataset.Tables("SearchColumns").NewRow()
            NewRow("Name") = Name
            NewRow("Width") = Width

            JustDealsDataset.Tables("SearchColumns").Rows.Add(NewRow)

        Next I

    End Sub

    ''' <summary>
    ''' Refills the search list with one item for each Searches row whose Tab equals SelectedTab.
    ''' When the Searches table is empty, the list is left as it was and only the toolbar state is
    ''' refreshed.
    ''' </summary>
    Public Sub LoadGrid()

        If JustDealsDataset.Tables("Searches").Rows.Count = 0 Then
            SetToolbarIcons()
            Exit Sub
        End If

        fMain.lstSearches.Items.Clear()

        Dim I, J As Integer

        For I = 0 To JustDealsDataset.Tables("Searches").Rows.Count - 1

            If JustDealsDataset.Tables("Searches").Rows(I)("Tab") = SelectedTab Then
                Dim NewItem As System.Windows.Forms.ListViewItem
                ' The item plus the blank subitems below give exactly one cell per SearchColumns
                ' row, so DrawGridLine can write SubItems(I) for every I. For example, five column
                ' rows produce the item text plus four subitems.
                NewItem = fMain.lstSearches.Items.Add("")
                'Add blank subitems to ensure the grid lines show up
                For J = 1 To JustDealsDataset.Tables("SearchColumns").Rows.Count - 1
                    NewItem.SubItems.Add("")
                Next J
                ' Passes both the item's position in the list and its row position in Searches,
                ' since the two differ once rows from other tabs are skipped.
                DrawGridLine(NewItem.Index, I)
            End If

        Next I

        SetToolbarIcons()
        SetBackground(fMain.lstSearches)

    End Sub

    ''' <summary>
    ''' Fills one list item from one Searches row, choosing each cell's content by column name
    ''' rather than position, so values follow their columns if the order changes. The Tag, tooltip
    ''' and first-cell colour get the same values on every pass.
    ''' </summary>
    Public Sub DrawGridLine(ByVal Index As Integer, ByVal UserRow As Integer)

        Dim ColumnName As String

        Dim I As Integer
        Dim DisplayValue As String

        For I = 0 To JustDealsDataset.Tables("SearchColumns").Rows.Count - 1

            DisplayValue = ""

            If I = 0 Then
                ' Column 0 gets no text; its image index is set to -1, so no image is drawn.
                fMain.lstSearches.Items(Index).ImageIndex = -1
            Else
                ColumnName = JustDealsDataset.Tables("SearchColumns").Rows(I)("Name").ToString

                If ColumnName = "Searches" Then
                    DisplayValue = CStr(JustDealsDataset.Tables("Searches").Rows(UserRow)("DisplayName"))
                ElseIf ColumnName = "Best Price" Then
                    ' CStr raises an exception on a DBNull value, so LowestPrice, NewResults and
                    ' TotalResults must hold non-null values. ShowBlank shows an empty value as
                    ' "-".
                    DisplayValue = ShowBlank(CStr(JustDealsDataset.Tables("Searches").Rows(UserRow)("LowestPrice")))
                ElseIf ColumnName = "New Results" Then
                    DisplayValue = ShowBlank(CStr(JustDealsDataset.Tables("Searches").Rows(UserRow)("NewResults")))
                ElseIf ColumnName = "Total Results" Then
                    DisplayValue = ShowBlank(CStr(JustDealsDataset.Tables("Searches").Rows(UserRow)("TotalResults")))
                End If

                fMain.lstSearches.Items(Index).SubItems(I).Text = DisplayValue
            End If

            ' The Key stored here is how mnuChangeTabs_Click later finds the row behind a selected
            ' item.
            fMain.lstSearches.Items(Index).Tag = JustDealsDataset.Tables("Searches").Rows(UserRow)("Key")
            fMain.lstSearches.Items(Index).ToolTipText = CStr(JustDealsDataset.Tables("Searches").Rows(UserRow)("Keyword"))

            ' Disabled searches are drawn in dark grey and enabled ones in black; only the first
            ' cell's colour changes.
            If JustDealsDataset.Tables("Searches").Rows(UserRow)("Enabled") = True Then
                fMain.lstSearches.Items(Index).SubItems(0).ForeColor = Color.Black
            Else
                fMain.lstSearches.Items(Index).SubItems(0).ForeColor = Color.DarkGray
            End If

        Next I

        ' Forces an immediate repaint so the new cell text shows without waiting for the next
        ' paint cycle.
        fMain.lstSearches.Refresh()

    End Sub

    ''' <summary>
    ''' Saves the window position and the column layout into the dataset, writes the database, and
    ''' removes bar.bmp. Widths are copied into the dataset before SaveDatabase so they are stored
    ''' by the same save.
    ''' </summary>
    Public Sub CleanupOnExit()

        Dim TempPath As String

        ' Coordinates below -4, such as the -32000 Windows reports for a minimized form, are not
        ' stored, and the previous saved position stays.
        If fMain.Left >= -4 Then JustDealsDataset.Tables("Settings").Rows(0)("ScreenX") = fMain.Left
        If fMain.Top >= -4 Then JustDealsDataset.Tables("Settings").Rows(0)("ScreenY") = fMain.Top

        SaveSearchColumnWidths()

        SaveDatabase()

        ' The file is looked for in the application's base folder, not the current working
        ' directory.
        TempPath = System.AppDomain.CurrentDomain.BaseDirectory
        If System.IO.File.Exists(TempPath & "bar.bmp") Then System.IO.File.Delete(TempPath & "bar.bmp")

    End Sub

    ''' <summary>
    ''' Returns "-" for an empty string and the text unchanged otherwise. Because VB's string
    ''' equality treats Nothing as equal to "", Nothing also gives "-", while "12.50" comes back as
    ''' "12.50".
    ''' </summary>
    Public Function ShowBlank(ByVal text As String) As String

        If text = "" Then
            Return "-"
        Else
            Return text
        End If

    End Function

    ''' <summary>
    ''' Sets the enabled state of toolbar buttons and menu items from the number of selected
    ''' searches and from the caption of the disable-searches menu item. Search and remove need at
    ''' least one selection, modify, duplicate and copy need exactly one, and the search menu also
    ''' needs that caption to read "Disable Searches".
    ''' </summary>
    Public Sub SetToolbarIcons()

        SetBackground(fMain.lstSearches)

        If fMain.lstSearches.SelectedItems.Count > 0 Then
            fMain.ToolStripButtonSearch.Enabled = True
        Else
            fMain.ToolStripButtonSearch.Enabled = False
        End If

        Dim Flag As Boolean

        ' The decision rests only on the literal caption text. Any caption other than "Disable
        ' Searches" turns both search menus off.
        If fMain.DisableSearchesToolStripMenuItem1.Text = "Disable Searches" Then
            fMain.SearchToolStripMenuItem1.Enabled = True
            fMain.mnuSearchesSearch.Enabled = True
        Else
            fMain.SearchToolStripMenuItem1.Enabled = False
            fMain.mnuSearchesSearch.Enabled = False

        End If

        ' Exactly one selection is required, so selecting two searches disables modify, duplicate
        ' and copy.
        If fMain.lstSearches.SelectedItems.Count = 1 Then
            fMain.ToolStripButtonModifySearch.Enabled = True
            fMain.mnuSearchesModify.Enabled = True
            fMain.ModifyASearchToolStripMenuItem.Enabled = True
            fMain.mnuDuplicate.Enabled = True
            fMain.CopySearchToolStripMenuItem.Enabled = True
        Else
            fMain.ToolStripButtonModifySearch.Enabled = False
            fMain.mnuSearchesModify.Enabled = False
            fMain.ModifyASearchToolStripMenuItem.Enabled = False
            fMain.mnuDuplicate.Enabled = False
            fMain.CopySearchToolStripMenuItem.Enabled = False
        End If

        If fMain.lstSearches.SelectedItems.Count > 0 Then
            fMain.ToolStripButtonRemoveSearch.Enabled = True
            fMain.mnuSearchesRemove.Enabled = True
            fMain.RemoveSearchToolStripMenuItem.Enabled = True
        Else
            fMain.ToolStripButtonRemoveSearch.Enabled = False
            fMain.mnuSearchesRemove.Enabled = False
            fMain.RemoveSearchToolStripMenuItem.Enabled = False
        End If

        If fMain.lstSearches.SelectedItems.Count = 0 Then
            Flag = False
        Else
            Flag = True
        End If

        fMain.mnuSearchesChangeTab.Enabled = Flag
        fMain.mnuSearchesResults.Enabled = Flag
        fMain.mnuSearchesSearch.Enabled = Flag And fMain.SearchToolStripMenuItem1.Enabled

    End Sub

    ''' <summary>
    ''' Stores the busy state that mnuSearchByTabs_Click waits on. Raising it also starts tmrBusy;
    ''' passing False only clears the flag and does not stop the timer here.
    ''' </summary>
    Public Sub SetBusy(ByVal state As Boolean)

        BusyFlag = state

        If BusyFlag Then
            fMain.tmrBusy.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when the file is missing. Otherwise playback starts in the background and the
    ''' call returns without waiting for the sound to end.
    ''' </summary>
    Public Sub PlaySound(ByVal Filename As String)

        If Not System.IO.File.Exists(Filename) Then
            Exit Sub
        End If
        My.Computer.Audio.Play(Filename, AudioPlayMode.Background)

    End Sub

    ''' <summary>
    ''' Publishes the searching state and mirrors it in the interface. The cancel menu item is
    ''' enabled only while searching, and the search button swaps to image 1 while searching and
    ''' image 0 otherwise. imgToolbar must therefore hold at least two images.
    ''' </summary>
    Public Sub SetSearchingAuctions(ByVal Flag As Boolean)

        SearchingAuctions = Flag

        fMain.CancelSearchesToolStripMenuItem.Enabled = Flag

        If SearchingAuctions Then
            fMain.ToolStripButtonSearch.Image = fMain.imgToolbar.Images(1)
        Else
            fMain.ToolStripButtonSearch.Image = fMain.imgToolbar.Images(0)
        End If
        ' Repaints right away, before the caller begins its long search loop.
        fMain.Refresh()
        'Needed to update the GUI
        System.Windows.Forms.Application.DoEvents()

    End Sub

End Module
