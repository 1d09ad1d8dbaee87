-- The teletransmission base that TCmaint's operations read and write (SQLite, for the DAO stand-in).
create table praticien (
    idps integer primary key,
    noidentfac text,
    cleidentfac text,
    noidentnat text,
    nomps text,
    prenomps text
);

-- etat holds an ETATLOT value.
create table lot (
    nolot integer not null,
    idps integer not null references praticien (idps),
    etat integer not null default 0,
    primary key (idps, nolot)
);
