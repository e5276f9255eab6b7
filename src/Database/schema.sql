-- Tables that the controllers read and no code creates; the installed product brings them in its
-- database files. Each column's type lets AdapterBase fill the model's property (INT for an int,
-- INTEGER for a long).
-- imtables.db: IMTableController records each new IM table here.
CREATE TABLE IF NOT EXISTS tablelist (name TEXT);
-- profile.db
CREATE TABLE IF NOT EXISTS profile (keystrokes TEXT, pattern TEXT, hits INTEGER, isCustom INTEGER, timestamp INTEGER, ChasewKey TEXT, bpmfKey TEXT);
-- SearchTypingDataZH.db
CREATE TABLE IF NOT EXISTS ChineseSeq (keystroke TEXT, text TEXT, inputSubSeq1 TEXT, inputSubSeq2 TEXT, ime TEXT, timestamp INT, freq INT);
-- SearchTypingDataENG.db
CREATE TABLE IF NOT EXISTS Acronym (seq TEXT, word TEXT, key TEXT, timestamp INT, freq INT);
CREATE TABLE IF NOT EXISTS SubSeq (seq TEXT, word TEXT, key TEXT, timestamp INT, freq INT);
-- tsi.db
CREATE TABLE IF NOT EXISTS word_table (wordId INTEGER, word TEXT);
