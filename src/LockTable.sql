-- The lock table GMDBDAO.LockDatabase, LockTable and their unlocks use: a database used with
-- GMDBDAO's locks holds it. PKey is the primary key, so a second lock of the same key fails.
CREATE TABLE LockTable (PKey VARCHAR(50) NOT NULL PRIMARY KEY, Name VARCHAR(255))
