''' <summary>
''' ID parametrů modulu Ubytování (řádky tabulky Parametry), se kterými pracuje clsParametr.ModulHotel.
''' Čísla navazují za nejvyšší ID parametru použité jinde, aby se s žádným nepotkala; chybějící řádek
''' vytvoří ParamObj s výchozí hodnotou.
''' </summary>
Public Enum Paramsys As Short
    HromVyuctMinDelka = 230
    HromVyuctMod = 231
    HromVyuctVcetneDriveKoncicich = 232
    HromVyuctZalohyNaDalsi = 233
    VyuctovaniDenVMesici = 234
    VyuctovaniMesic = 235
    SazbaDPHUbytovani = 236
    KauceMaxPocetDni = 237
    KauceProcenta = 238
    CenaZaKWH = 239
    TypyOsobPlaticiZaElektrinu = 240
    ElektroZaloha = 241
    ElektroDouctovani = 242
    PouzivatElektromery = 243
    VychoziPoradnikWeb = 244
End Enum
