-- dtset.mdb: the CYNOREN user(s) of this installation.
CREATE TABLE MsSysBuilder (MsSysWho TEXT, MsSySIni TEXT, MsSysUpdate DATETIME);
