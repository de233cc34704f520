-- Stand-in for the parts tables of the SQL Server or Oracle parts database, on PostgreSQL. bom
-- holds every column of the three select lists in insertOdbc. SQL Server names resolve to
-- public; Oracle names are qualified by the user, so the schema bomusr holds the same tables.
CREATE TABLE bom (
    code varchar(255), bomdsym varchar(255), bombsym varchar(255), type varchar(255),
    type1 varchar(255), type2 varchar(255), spec varchar(255), spec1 varchar(255),
    spec2 varchar(255), spec3 varchar(255), spec4 varchar(255), bomspec varchar(255),
    device varchar(255), device1 varchar(255), device2 varchar(255), bomdevice varchar(255),
    dtype varchar(255), maker varchar(255), bomprice1 varchar(255), bomprice2 varchar(255),
    bomprice3 varchar(255), bomweight varchar(255), bomwidth varchar(255), bomheight varchar(255),
    bomdepth varchar(255), bompin varchar(255), bomacsflg varchar(255), bomitem1 varchar(255),
    bomitem2 varchar(255), bomitem3 varchar(255), bomitem4 varchar(255), bomitem5 varchar(255),
    bomitem6 varchar(255), bomitem7 varchar(255), bomitem8 varchar(255), bomitem9 varchar(255),
    bomitem10 varchar(255), bomitem11 varchar(255), bomitem12 varchar(255), bomitem13 varchar(255),
    bomitem14 varchar(255), bomitem15 varchar(255), bomitem16 varchar(255), bomitem17 varchar(255),
    ordertype varchar(255), unitcount varchar(255), makercode varchar(255), devicecode varchar(255),
    mycode varchar(255), devicespec1 varchar(255), devicespec2 varchar(255),
    devicespec3 varchar(255), devicespec4 varchar(255), devicespec5 varchar(255),
    devicespec6 varchar(255), devicespec7 varchar(255), devicespec8 varchar(255),
    devicespec9 varchar(255), devicespec10 varchar(255), devicespec11 varchar(255),
    devicespec12 varchar(255), devicespec13 varchar(255), devicespec14 varchar(255),
    devicespec15 varchar(255), devicespec16 varchar(255), ordermark varchar(255),
    makername varchar(255), devicename varchar(255), devicesubname varchar(255),
    orderspec varchar(255), ordersubspec varchar(255), bsucode varchar(255),
    devicemark varchar(255), arrangemark varchar(255), checkmark varchar(255),
    itemcode varchar(255), orderlot varchar(255), purchasetime varchar(255),
    controlcode varchar(255), unit varchar(255), deliveryday varchar(255),
    deliverymark varchar(255), releaseday varchar(255), salesstopday varchar(255),
    salesendday varchar(255), price varchar(255), spec5 varchar(255), spec6 varchar(255),
    spec7 varchar(255), bomconfirm varchar(255)
);
CREATE TABLE pin (code varchar(255));
CREATE TABLE acsry (code varchar(255), bomacscode varchar(255), bomacsgcode varchar(255));
CREATE SCHEMA bomusr;
CREATE TABLE bomusr.bom (LIKE public.bom);
CREATE TABLE bomusr.pin (LIKE public.pin);
CREATE TABLE bomusr.acsry (LIKE public.acsry);
ALTER ROLE bomusr SET search_path = public;
