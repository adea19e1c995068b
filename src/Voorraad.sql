create table Voorraad (
    Artikelnr text primary key,
    ScanAantal integer default 0,
    Gevonden integer default 0,
    Voorraad integer default 0,
    TechnVoorraad integer default 0,
    ConsigVoorraad integer default 0,
    BeginVoorraad integer default 0,
    GeresVoorraad integer default 0,
    Naam1 text,
    Naam2 text
)
