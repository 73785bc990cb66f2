' STAND-IN. The real App.Strings.StringTable, where the code hides its own literal strings, is not
' in the repository. This stand-in only lets the code build and run: every member returns
' String.Empty. It decodes nothing and holds no text.
Namespace App.Strings
    Public NotInheritable Class StringTable
        Public Shared Function CachedString749() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString750() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString751() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString752() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString753() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString754() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString755() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString756() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString757() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString758() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString759() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString760() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString761() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString762() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString763() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString764() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString765() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString766() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString767() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString768() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString769() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString770() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString771() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString772() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString773() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString774() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString775() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString776() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString777() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString778() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString779() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString780() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString781() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString782() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString791() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString891() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString892() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString893() As String
            Return String.Empty
        End Function
        Public Shared Function CachedString894() As String
            Return String.Empty
        End Function
        Public Shared Function GetText000() As String
            Return String.Empty
        End Function
        Public Shared Function GetText001() As String
            Return String.Empty
        End Function
        Public Shared Function GetText002() As String
            Return String.Empty
        End Function
        Public Shared Function GetText003() As String
            Return String.Empty
        End Function
        Public Shared Function GetText004() As String
            Return String.Empty
        End Function
        Public Shared Function GetText005() As String
            Return String.Empty
        End Function
        Public Shared Function GetText006() As String
            Return String.Empty
        End Function
        Public Shared Function GetText007() As String
            Return String.Empty
        End Function
        Public Shared Function GetText008() As String
            Return String.Empty
        End Function
        Public Shared Function GetText009() As String
            Return String.Empty
        End Function
        Public Shared Function GetText010() As String
            Return String.Empty
        End Function
        Public Shared Function GetText011() As String
            Return String.Empty
        End Function
        Public Shared Function GetText012() As String
            Return String.Empty
        End Function
        Public Shared Function GetText014() As String
            Return String.Empty
        End Function
        Public Shared Function GetText015() As String
            Return String.Empty
        End Function
        Public Shared Function GetText016() As String
            Return String.Empty
        End Function
        Public Shared Function GetText017() As String
            Return String.Empty
        End Function
        Public Shared Function GetText022() As String
            Return String.Empty
        End Function
        Public Shared Function GetText023() As String
            Return String.Empty
        End Function
        Public Shared Function GetText033() As String
            Return String.Empty
        End Function
        Public Shared Function GetText036() As String
            Return String.Empty
        End Function
        Public Shared Function GetText037() As String
            Return String.Empty
        End Function
        Public Shared Function GetText058() As String
            Return String.Empty
        End Function
        Public Shared Function GetText065() As String
            Return String.Empty
        End Function
        Public Shared Function GetText070() As String
            Return String.Empty
        End Function
        Public Shared Function GetText073() As String
            Return String.Empty
        End Function
        Public Shared Function GetText074() As String
            Return String.Empty
        End Function
        Public Shared Function GetText075() As String
            Return String.Empty
        End Function
        Public Shared Function GetText079() As String
            Return String.Empty
        End Function
        Public Shared Function GetText081() As String
            Return String.Empty
        End Function
        Public Shared Function GetText082() As String
            Return String.Empty
        End Function
        Public Shared Function GetText085() As String
            Return String.Empty
        End Function
        Public Shared Function GetText087() As String
            Return String.Empty
        End Function
        Public Shared Function GetText089() As String
            Return String.Empty
        End Function
        Public Shared Function GetText091() As String
            Return String.Empty
        End Function
        Public Shared Function GetText093() As String
            Return String.Empty
        End Function
        Public Shared Function GetText096() As String
            Return String.Empty
        End Function
        Public Shared Function GetText099() As String
            Return String.Empty
        End Function
        Public Shared Function GetText100() As String
            Return String.Empty
        End Function
        Public Shared Function GetText101() As String
            Return String.Empty
        End Function
        Public Shared Function GetText102() As String
            Return String.Empty
        End Function
        Public Shared Function GetText103() As String
            Return String.Empty
        End Function
        Public Shared Function GetText107() As String
            Return String.Empty
        End Function
        Public Shared Function GetText116() As String
            Return String.Empty
        End Function
        Public Shared Function GetText118() As String
            Return String.Empty
        End Function
        Public Shared Function GetText120() As String
            Return String.Empty
        End Function
        Public Shared Function GetText121() As String
            Return String.Empty
        End Function
        Public Shared Function GetText122() As String
            Return String.Empty
        End Function
        Public Shared Function GetText127() As String
            Return String.Empty
        End Function
        Public Shared Function GetText138() As String
            Return String.Empty
        End Function
        Public Shared Function GetText141() As String
            Return String.Empty
        End Function
        Public Shared Function GetText143() As String
            Return String.Empty
        End Function
        Public Shared Function GetText144() As String
            Return String.Empty
        End Function
        Public Shared Function GetText145() As String
            Return String.Empty
        End Function
        Public Shared Function GetText153() As String
            Return String.Empty
        End Function
        Public Shared Function GetText157() As String
            Return String.Empty
        End Function
        Public Shared Function GetText158() As String
            Return String.Empty
        End Function
        Public Shared Function GetText160() As String
            Return String.Empty
        End Function
        Public Shared Function GetText161() As String
            Return String.Empty
        End Function
        Public Shared Function GetText163() As String
            Return String.Empty
        End Function
        Public Shared Function GetText164() As String
            Return String.Empty
        End Function
        Public Shared Function GetText165() As String
            Return String.Empty
        End Function
        Public Shared Function GetText166() As String
            Return String.Empty
        End Function
        Public Shared Function GetText167() As String
            Return String.Empty
        End Function
        Public Shared Function GetText168() As String
            Return String.Empty
        End Function
        Public Shared Function GetText169() As String
            Return String.Empty
        End Function
        Public Shared Function GetText175() As String
            Return String.Empty
        End Function
        Public Shared Function GetText176() As String
            Return String.Empty
        End Function
        Public Shared Function GetText185() As String
            Return String.Empty
        End Function
        Public Shared Function GetText186() As String
            Return String.Empty
        End Function
        Public Shared Function GetText187() As String
            Return String.Empty
        End Function
        Public Shared Function GetText204() As String
            Return String.Empty
        End Function
        Public Shared Function GetText209() As String
            Return String.Empty
        End Function
        Public Shared Function GetText212() As String
            Return String.Empty
        End Function
        Public Shared Function GetText213() As String
            Return String.Empty
        End Function
        Public Shared Function GetText215() As String
            Return String.Empty
        End Function
        Public Shared Function GetText216() As String
            Return String.Empty
        End Function
        Public Shared Function GetText220() As String
            Return String.Empty
        End Function
        Public Shared Function GetText221() As String
            Return String.Empty
        End Function
        Public Shared Function GetText223() As String
            Return String.Empty
        End Function
        Public Shared Function GetText224() As String
            Return String.Empty
        End Function
        Public Shared Function GetText225() As String
            Return String.Empty
        End Function
        Public Shared Function GetText226() As String
            Return String.Empty
        End Function
        Public Shared Function GetText227() As String
            Return String.Empty
        End Function
        Public Shared Function GetText229() As String
            Return String.Empty
        End Function
        Public Shared Function GetText230() As String
            Return String.Empty
        End Function
        Public Shared Function GetText231() As String
            Return String.Empty
        End Function
        Public Shared Function GetText232() As String
            Return String.Empty
        End Function
        Public Shared Function GetText233() As String
            Return String.Empty
        End Function
        Public Shared Function GetText234() As String
            Return String.Empty
        End Function
        Public Shared Function GetText235() As String
            Return String.Empty
        End Function
        Public Shared Function GetText236() As String
            Return String.Empty
        End Function
        Public Shared Function GetText237() As String
            Return String.Empty
        End Function
        Public Shared Function GetText238() As String
            Return String.Empty
        End Function
        Public Shared Function GetText239() As String
            Return String.Empty
        End Function
        Public Shared Function GetText240() As String
            Return String.Empty
        End Function
        Public Shared Function GetText241() As String
            Return String.Empty
        End Function
        Public Shared Function GetText242() As String
            Return String.Empty
        End Function
        Public Shared Function GetText243() As String
            Return String.Empty
        End Function
        Public Shared Function GetText244() As String
            Return String.Empty
        End Function
        Public Shared Function GetText245() As String
            Return String.Empty
        End Function
        Public Shared Function GetText246() As String
            Return String.Empty
        End Function
        Public Shared Function GetText249() As String
            Return String.Empty
        End Function
        Public Shared Function GetText285() As String
            Return String.Empty
        End Function
        Public Shared Function GetText287() As String
            Return String.Empty
        End Function
        Public Shared Function GetText288() As String
            Return String.Empty
        End Function
        Public Shared Function GetText292() As String
            Return String.Empty
        End Function
        Public Shared Function GetText293() As String
            Return String.Empty
        End Function
        Public Shared Function GetText294() As String
            Return String.Empty
        End Function
        Public Shared Function GetText296() As String
            Return String.Empty
        End Function
        Public Shared Function GetText302() As String
            Return String.Empty
        End Function
        Public Shared Function GetText315() As String
            Return String.Empty
        End Function
        Public Shared Function GetText341() As String
            Return String.Empty
        End Function
        Public Shared Function GetText344() As String
            Return String.Empty
        End Function
        Public Shared Function GetText345() As String
            Return String.Empty
        End Function
        Public Shared Function GetText346() As String
            Return String.Empty
        End Function
        Public Shared Function GetText347() As String
            Return String.Empty
        End Function
        Public Shared Function GetText348() As String
            Return String.Empty
        End Function
        Public Shared Function GetText349() As String
            Return String.Empty
        End Function
        Public Shared Function GetText350() As String
            Return String.Empty
        End Function
        Public Shared Function GetText351() As String
            Return String.Empty
        End Function
        Public Shared Function GetText352() As String
            Return String.Empty
        End Function
        Public Shared Function GetText353() As String
            Return String.Empty
        End Function
        Public Shared Function GetText354() As String
            Return String.Empty
        End Function
        Public Shared Function GetText355() As String
            Return String.Empty
        End Function
        Public Shared Function GetText356() As String
            Return String.Empty
        End Function
        Public Shared Function GetText357() As String
            Return String.Empty
        End Function
        Public Shared Function GetText358() As String
            Return String.Empty
        End Function
        Public Shared Function GetText359() As String
            Return String.Empty
        End Function
        Public Shared Function GetText360() As String
            Return String.Empty
        End Function
        Public Shared Function GetText361() As String
            Return String.Empty
        End Function
        Public Shared Function GetText362() As String
            Return String.Empty
        End Function
        Public Shared Function GetText363() As String
            Return String.Empty
        End Function
        Public Shared Function GetText364() As String
            Return String.Empty
        End Function
        Public Shared Function GetText365() As String
            Return String.Empty
        End Function
        Public Shared Function GetText366() As String
            Return String.Empty
        End Function
        Public Shared Function GetText367() As String
            Return String.Empty
        End Function
        Public Shared Function GetText368() As String
            Return String.Empty
        End Function
        Public Shared Function GetText369() As String
            Return String.Empty
        End Function
        Public Shared Function GetText370() As String
            Return String.Empty
        End Function
        Public Shared Function GetText371() As String
            Return String.Empty
        End Function
        Public Shared Function GetText372() As String
            Return String.Empty
        End Function
        Public Shared Function GetText373() As String
            Return String.Empty
        End Function
        Public Shared Function GetText374() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString375() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString376() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString377() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString378() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString379() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString380() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString381() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString382() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString383() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString384() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString385() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString386() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString387() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString388() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString389() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString390() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString391() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString392() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString393() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString394() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString395() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString396() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString397() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString398() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString399() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString400() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString401() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString402() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString403() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString404() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString405() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString406() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString407() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString408() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString409() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString410() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString411() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString412() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString413() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString414() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString415() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString416() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString417() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString418() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString419() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString420() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString421() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString422() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString423() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString424() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString425() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString426() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString427() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString428() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString429() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString430() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString431() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString432() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString433() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString434() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString435() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString436() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString437() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString438() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString439() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString440() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString441() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString442() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString443() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString444() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString445() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString446() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString447() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString448() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString449() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString460() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString462() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString464() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString466() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString467() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString469() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString470() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString471() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString472() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString473() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString474() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString475() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString476() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString477() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString596() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString607() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString617() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString638() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString639() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString640() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString643() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString644() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString645() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString646() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString647() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString648() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString649() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString650() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString651() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString652() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString653() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString654() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString655() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString656() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString657() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString658() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString659() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString660() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString661() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString662() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString663() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString664() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString665() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString666() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString667() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString668() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString669() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString676() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString677() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString678() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString679() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString685() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString687() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString692() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString693() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString694() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString695() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString696() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString697() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString698() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString699() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString700() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString701() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString702() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString703() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString704() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString705() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString706() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString707() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString708() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString709() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString710() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString711() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString712() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString713() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString714() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString715() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString716() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString717() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString718() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString719() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString720() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString721() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString722() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString723() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString724() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString725() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString726() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString727() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString728() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString729() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString730() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString731() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString732() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString733() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString734() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString735() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString737() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString738() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString739() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString740() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString741() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString742() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString743() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString744() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString745() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString746() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString747() As String
            Return String.Empty
        End Function
        Public Shared Function LookupString748() As String
            Return String.Empty
        End Function
    End Class
End Namespace
