-- Stand-in for Brivator's Pervasive database in PostgreSQL: the tables and columns that Voorraad
-- reads and writes.
create table Artikel (
    ArtCodeVerk varchar(20) primary key,
    ArtCodeInk varchar(20),
    ArtNaam1 varchar(40),
    ArtNaam2 varchar(40),
    ArtPrijs4 real,
    ArtLevCode1 varchar(20),
    ArtBtwMode smallint,
    ArtBtw smallint,
    ArtGroepsCode smallint,
    ArtCatalogus smallint,
    ArtBoekSoort smallint,
    ArtEenheid varchar(10)
);

create table ArtikelOmzet (
    ArtCodeVerk varchar(20) primary key,
    ArtOmzBeginVrd integer,
    ArtOmzTechnVrd integer,
    ArtOmzConsigVrd integer,
    ArtOmzGrsvVrd integer
);

create table InkoopOrderRegel (
    OrderNummer varchar(20),
    Memo varchar(40),
    RegelNummer integer,
    Boekjaar smallint,
    Periode smallint,
    Positie smallint,
    Orden real,
    Bestel real,
    Levorden real,
    Verkoopsoort smallint,
    ArtNr varchar(20),
    KredNr varchar(20),
    ArtNaam varchar(60),
    KredNaam varchar(20),
    LaatFact varchar(10),
    BTWMode smallint,
    BTWTarief smallint,
    Laagwaarde smallint,
    GroepsCode smallint,
    TariefCode smallint
);
