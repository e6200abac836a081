-- Tables of the program's SQLite database (My.Settings.SQLiteConnectionString) and of a
-- project's drawing store (Data). Each table is made only where it is missing.
-- Column order matters: ImportDB and "INSERT INTO Drawings SELECT newdata.*" read by position.

-- Material list of the open project. State is a bit mask; Path holds the group number in its
-- bits above 48 (-1 marks project-name rows).
CREATE TABLE IF NOT EXISTS Components (
    Id INTEGER PRIMARY KEY,
    BMKZ TEXT,
    AOK TEXT,
    Name TEXT,
    Article TEXT,
    State INTEGER,
    Path INTEGER
);

-- Macro library. Path is a backslash tree path; LastUsed is a DateTime.ToBinary from GetDate().
CREATE TABLE IF NOT EXISTS Circuits (
    Id INTEGER PRIMARY KEY,
    Name TEXT,
    Path TEXT,
    File BLOB,
    Rating INTEGER NOT NULL DEFAULT 0,
    LastUsed INTEGER
);

-- Drawings of parts by name and article.
CREATE TABLE IF NOT EXISTS Drawings (
    Id INTEGER PRIMARY KEY,
    Name TEXT,
    Article TEXT,
    File BLOB
);

-- Pages of a project's drawing store (SQLitePageEnumerator); the upsert needs Name unique.
CREATE TABLE IF NOT EXISTS Data (
    Name TEXT UNIQUE,
    File BLOB
);
