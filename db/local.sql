CREATE TABLE LocalInfo (FilePath TEXT);
