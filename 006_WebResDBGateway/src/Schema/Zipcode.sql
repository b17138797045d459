-- The zip code database zipcode.mdb beside the main database, in SQLite form for the Jet stand-in.

CREATE TABLE Zip (
    Zip TEXT COLLATE NOCASE, City TEXT COLLATE NOCASE, State TEXT COLLATE NOCASE, Country TEXT COLLATE NOCASE
);

CREATE TABLE UniqueStates (State TEXT COLLATE NOCASE, Country TEXT COLLATE NOCASE);
