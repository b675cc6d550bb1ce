-- Schema and rows of the deposition database of part 005 (PostgreSQL). Run as the owner of the database:
--   psql "host=localhost dbname=mivibex user=mivibex password=mivibex" -f MiviBex.sql
-- Running it again resets the database to these rows.
-- SourceCrossRef: the sources; SOURCE_TYPE BOUNDARY marks the model's boundary (background) sources.
-- ModelResult: the deposition (grams) of each source in each model grid cell (CELL_ID of ModelGrid).
-- GroupName / GroupIDRef: groups of sources (Group/Ungroup Sources).
-- TotalDeposition, DepositionFraction (Preprocess Deposition), <StudyArea>_INT (Intersect Study Area),
-- AreaFraction, DepositionSet, DepositionChart, DepositionMap (Display Deposition) are made by the jobs.
DROP TABLE IF EXISTS SourceCrossRef, ModelResult, GroupName, GroupIDRef, TotalDeposition, DepositionFraction,
    AreaFraction, DepositionSet, DepositionChart, DepositionMap, StudyArea_INT;
CREATE TABLE SourceCrossRef (SOURCE_ID integer PRIMARY KEY, SOURCE_NAME varchar(255) NOT NULL UNIQUE, SOURCE_TYPE varchar(20) NOT NULL);
CREATE TABLE ModelResult (CELL_ID integer NOT NULL, SOURCE_ID integer NOT NULL, CELL_VALUE double precision NOT NULL);
CREATE TABLE GroupName (GROUP_ID integer PRIMARY KEY, GROUP_NAME varchar(255) NOT NULL UNIQUE);
CREATE TABLE GroupIDRef (GROUP_ID integer NOT NULL, SOURCE_ID integer NOT NULL);
INSERT INTO SourceCrossRef VALUES (1, 'Plant A', 'SOURCE'), (2, 'Plant B', 'SOURCE'), (3, 'Incinerator C', 'SOURCE'),
    (4, 'Smelter D', 'SOURCE'), (100, 'Global background', 'BOUNDARY'), (101, 'Regional background', 'BOUNDARY');
-- Four cells (1-4) of the model grid; each source deposits in every cell.
INSERT INTO ModelResult VALUES
    (1, 1, 40), (1, 2, 20), (1, 3, 10), (1, 4, 5), (1, 100, 8), (1, 101, 4),
    (2, 1, 30), (2, 2, 30), (2, 3, 20), (2, 4, 5), (2, 100, 8), (2, 101, 2),
    (3, 1, 10), (3, 2, 40), (3, 3, 30), (3, 4, 10), (3, 100, 8), (3, 101, 6),
    (4, 1, 20), (4, 2, 10), (4, 3, 40), (4, 4, 20), (4, 100, 8), (4, 101, 2);
