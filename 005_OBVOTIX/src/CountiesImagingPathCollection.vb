' Fixed lookup from a county name, or from the AS400237 host key, to a CountyImagingPath that
' carries a share path plus a user name and a password string. Each instance fills a new
' Dictionary in its constructor and passes it to ReadOnlyDictionary, so callers can read entries
' but cannot add, replace or remove them. CountyImagingServer builds one of these and reads a
' single entry by key. CountyImagingConnection later takes such a path and may append an \imaging
' segment to it.
Imports System.Collections.ObjectModel

''' <summary>
''' Reading through the indexer throws KeyNotFoundException when the key is absent, so a misspelled
''' or unlisted county fails at the caller instead of yielding Nothing; TryGetValue or ContainsKey
''' avoid the exception. Keys use the default string comparer, which is case-sensitive: "Adams"
''' matches but "adams" does not, and "Rock Island" must include its space.
''' </summary>
Friend Class CountiesImagingPathCollection
    Inherits ReadOnlyDictionary(Of String, CountyImagingPath)

    ''' <summary>
    ''' Key for the one entry that is not a county. Callers can look that host up through this
    ''' constant instead of repeating the literal, and it resolves to StorageImagingPath with empty
    ''' user and password strings.
    ''' </summary>
    Public Const AS400237 As String = "10.10.4.237"
    ''' <summary>
    ''' Share used by the AS400237 entry. Like most of the county paths, its last segment is
    ''' Imaging, so CountyImagingConnection, which tests the lower-cased path for a trailing
    ''' \imaging, uses it unchanged.
    ''' </summary>
    Public Const StorageImagingPath As String = "\\storage.example\Imaging"
    ''' <summary>
    ''' Every call rebuilds the whole table, so each instance owns its own dictionary and nothing is
    ''' shared between instances. Construction cost grows with the number of entries, and
    ''' CountyImagingServer pays it each time it is constructed.
    ''' </summary>
    Public Sub New()
        ' The From initializer calls Add for each pair, so a repeated key would throw
        ' ArgumentException while the table is being built. Only the Adams entry passes non-empty
        ' user and password strings, and every other entry passes empty strings. The last segment
        ' is spelled Imaging, imaging or IMAGING depending on the entry, but
        ' CountyImagingConnection lower-cases the path before its suffix test, so casing does not
        ' decide whether \imaging is appended. The JoDaviess path ends in _Imaging, so that test
        ' fails and the connection targets the path with \imaging added.
        MyBase.New(New Dictionary(Of String, CountyImagingPath) From {
        {AS400237, New CountyImagingPath(StorageImagingPath, "", "")},
        {"Adams", New CountyImagingPath("\\imaging.site01.example\imaging", "<imaging-user>", "<imaging-password>")},
{"Alexander", New CountyImagingPath("\\imaging.site02.example\Imaging", "", "")},
{"Bond", New CountyImagingPath("\\imaging.site03.example\imaging", "", "")},
{"Boone", New CountyImagingPath("\\imaging.site04.example\imaging", "", "")},
{"Brown", New CountyImagingPath("\\imaging.site05.example\Imaging", "", "")},
{"Bureau", New CountyImagingPath("\\imaging.site06.example\Imaging", "", "")},
{"Calhoun", New CountyImagingPath("\\imaging.site07.example\Imaging", "", "")},
{"Carroll", New CountyImagingPath("\\imaging.site08.example\Imaging", "", "")},
{"Cass", New CountyImagingPath("\\imaging.site09.example\Imaging", "", "")},
{"Christian", New CountyImagingPath("\\imaging.site10.example\imaging", "", "")},
{"Clark", New CountyImagingPath("\\imaging.site11.example\Imaging", "", "")},
{"Clay", New CountyImagingPath("\\imaging.site12.example\imaging", "", "")},
{"Clinton", New CountyImagingPath("\\imaging.site13.example\imaging", "", "")},
{"Coles", New CountyImagingPath("\\imaging.site14.example\imaging", "", "")},
{"Crawford", New CountyImagingPath("\\imaging.site15.example\Imaging", "", "")},
{"Cumberland", New CountyImagingPath("\\imaging.site16.example\imaging", "", "")},
{"DeWitt", New CountyImagingPath("\\imaging.site17.example\imaging", "", "")},
{"Douglas", New CountyImagingPath("\\imaging.site18.example\imaging", "", "")},
{"Edgar", New CountyImagingPath("\\imaging.site19.example\Imaging", "", "")},
{"Edwards", New CountyImagingPath("\\imaging.site20.example\Imaging", "", "")},
{"Effingham", New CountyImagingPath("\\imaging.site21.example\imaging", "", "")},
{"Fayette", New CountyImagingPath("\\imaging.site22.example\imaging", "", "")},
{"Ford", New CountyImagingPath("\\imaging.site23.example\imaging", "", "")},
{"Franklin", New CountyImagingPath("\\imaging.site24.example\imaging", "", "")},
{"Fulton", New CountyImagingPath("\\imaging.site25.example\imaging", "", "")},
{"Gallatin", New CountyImagingPath("\\imaging.site26.example\Imaging", "", "")},
{"Greene", New CountyImagingPath("\\imaging.site27.example\Imaging", "", "")},
{"Grundy", New CountyImagingPath("\\imaging.site28.example\Imaging", "", "")},
{"Hamilton", New CountyImagingPath("\\imaging.site29.example\Imaging", "", "")},
{"Hancock", New CountyImagingPath("\\imaging.site30.example\Imaging", "", "")},
{"Hardin", New CountyImagingPath("\\imaging.site31.example\Imaging", "", "")},
{"Henderson", New CountyImagingPath("\\Imaging.site32.example\imaging", "", "")},
{"Henry", New CountyImagingPath("\\Imaging.site33.example\imaging", "", "")},
{"Iroquois", New CountyImagingPath("\\imaging.site34.example\imaging", "", "")},
{"Jackson", New CountyImagingPath("\\imaging.site35.example\imaging", "", "")},
{"Jasper", New CountyImagingPath("\\imaging.site36.example\Imaging", "", "")},
{"Jefferson", New CountyImagingPath("\\imaging.site37.example\Imaging", "", "")},
{"Jersey", New CountyImagingPath("\\imaging.site38.example\Imaging", "", "")},
{"JoDaviess", New CountyImagingPath("\\imaging.site39.example\OBVOTIX_Imaging", "", "")},
{"Johnson", New CountyImagingPath("\\imaging.site40.example\imaging", "", "")},
{"Knox", New CountyImagingPath("\\Imaging.site41.example\imaging", "", "")},
{"Lawrence", New CountyImagingPath("\\imaging.site42.example\Imaging", "", "")},
{"Livingston", New CountyImagingPath("\\imaging.site43.example\Imaging", "", "")},
{"Logan", New CountyImagingPath("\\imaging.site44.example\imaging", "", "")},
{"Macon", New CountyImagingPath("\\10.10.11.58\imaging\Imaging", "", "")},
{"Macoupin", New CountyImagingPath("\\imaging.site46.example\imaging", "", "")},
{"Marion", New CountyImagingPath("\\imaging.site47.example\imaging", "", "")},
{"Marshall", New CountyImagingPath("\\imaging.site48.example\imaging", "", "")},
{"Mason", New CountyImagingPath("\\imaging.site49.example\imaging", "", "")},
{"Massac", New CountyImagingPath("\\imaging.site50.example\Imaging", "", "")},
{"McDonough", New CountyImagingPath("\\imaging.site51.example\Imaging", "", "")},
{"Menard", New CountyImagingPath("\\imaging.site52.example\Imaging", "", "")},
{"Mercer", New CountyImagingPath("\\imaging.site53.example\Imaging", "", "")},
{"Monroe", New CountyImagingPath("\\imaging.site54.example\Imaging", "", "")},
{"Montgomery", New CountyImagingPath("\\imaging.site55.example\images\Imaging", "", "")},
{"Morgan", New CountyImagingPath("\\imaging.site56.example\imaging", "", "")},
{"Moultrie", New CountyImagingPath("\\Imaging.site57.example\imaging", "", "")},
{"Ogle", New CountyImagingPath("\\imaging.site58.example\imaging", "", "")},
{"Perry", New CountyImagingPath("\\imaging.site59.example\Imaging", "", "")},
{"Piatt", New CountyImagingPath("\\imaging.site60.example\Imaging", "", "")},
{"Pike", New CountyImagingPath("\\imaging.site61.example\Imaging", "", "")},
{"Pope", New CountyImagingPath("\\imaging.site62.example\Imaging", "", "")},
{"Pulaski", New CountyImagingPath("\\imaging.site63.example\imaging", "", "")},
{"Putnam", New CountyImagingPath("\\imaging.site64.example\imaging", "", "")},
{"Randolph", New CountyImagingPath("\\imaging.site65.example\Imaging", "", "")},
{"Richland", New CountyImagingPath("\\imaging.site66.example\Imaging", "", "")},
{"Rock Island", New CountyImagingPath("\\10.10.11.84\Imaging", "", "")},
{"Saline", New CountyImagingPath("\\imaging.site68.example\Imaging", "", "")},
{"Schuyler", New CountyImagingPath("\\imaging.site69.example\Imaging", "", "")},
{"Scott", New CountyImagingPath("\\imaging.site70.example\Imaging", "", "")},
{"Shelby", New CountyImagingPath("\\imaging.site71.example\Imaging", "", "")},
{"Stark", New CountyImagingPath("\\Imaging.site72.example\imaging", "", "")},
{"Stephenson", New CountyImagingPath("\\imaging.site73.example\image\IMAGING", "", "")},
{"Union", New CountyImagingPath("\\imaging.site74.example\imaging", "", "")},
{"Wabash", New CountyImagingPath("\\imaging.site75.example\Imaging", "", "")},
{"Warren", New CountyImagingPath("\\imaging.site76.example\Imaging", "", "")},
{"Washington", New CountyImagingPath("\\imaging.site77.example\Imaging", "", "")},
{"Wayne", New CountyImagingPath("\\imaging.site78.example\imaging", "", "")},
{"White", New CountyImagingPath("\\imaging.site79.example\Imaging", "", "")},
{"Whiteside", New CountyImagingPath("\\imaging.site80.example\Imaging", "", "")},
{"Williamson", New CountyImagingPath("\\imaging.site81.example\Imaging", "", "")},
{"Woodford", New CountyImagingPath("\\imaging.site82.example\imaging", "", "")}
})
    End Sub

End Class
