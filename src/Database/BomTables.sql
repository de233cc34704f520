-- The BOM master tables, in the same layout in the WIM database and in the parts master file
-- (bom/BomMaster.db2). denkiowner, ejsiaowner and ejsiapurchase keep the column order of the
-- select lists in insertOdbc.
CREATE TABLE denkiowner (
    code TEXT, bomdsym TEXT, bombsym TEXT, type TEXT, type1 TEXT, type2 TEXT, spec TEXT, spec1 TEXT,
    spec2 TEXT, spec3 TEXT, spec4 TEXT, bomspec TEXT, device TEXT, device1 TEXT, device2 TEXT,
    bomdevice TEXT, dtype TEXT, maker TEXT, bomprice1 TEXT, bomprice2 TEXT, bomprice3 TEXT,
    bomweight TEXT, bomwidth TEXT, bomheight TEXT, bomdepth TEXT, bompin TEXT, bomacsflg TEXT,
    bomitem1 TEXT, bomitem2 TEXT, bomitem3 TEXT, bomitem4 TEXT, bomitem5 TEXT, bomitem6 TEXT,
    bomitem7 TEXT, bomitem8 TEXT, bomitem9 TEXT, bomitem10 TEXT, bomitem11 TEXT, bomitem12 TEXT,
    bomitem13 TEXT, bomitem14 TEXT, bomitem15 TEXT, bomitem16 TEXT, bomitem17 TEXT, ordertype TEXT,
    unitcount TEXT
);
CREATE TABLE ejsiaowner (
    code TEXT, makercode TEXT, devicecode TEXT, mycode TEXT, devicespec1 TEXT, devicespec2 TEXT,
    devicespec3 TEXT, devicespec4 TEXT, devicespec5 TEXT, devicespec6 TEXT, devicespec7 TEXT,
    devicespec8 TEXT, devicespec9 TEXT, devicespec10 TEXT, devicespec11 TEXT, devicespec12 TEXT,
    devicespec13 TEXT, devicespec14 TEXT, devicespec15 TEXT, devicespec16 TEXT, ordermark TEXT
);
CREATE TABLE ejsiapurchase (
    code TEXT, makername TEXT, devicename TEXT, devicesubname TEXT, orderspec TEXT,
    ordersubspec TEXT, bsucode TEXT, devicemark TEXT, arrangemark TEXT, checkmark TEXT,
    itemcode TEXT, orderlot TEXT, purchasetime TEXT, controlcode TEXT, unit TEXT, deliveryday TEXT,
    deliverymark TEXT, releaseday TEXT, salesstopday TEXT, salesendday TEXT, price TEXT, spec5 TEXT,
    spec6 TEXT, spec7 TEXT, bomconfirm TEXT
);
CREATE TABLE pin (code TEXT);
CREATE TABLE acsry (code TEXT, bomacscode TEXT, bomacsgcode TEXT);
