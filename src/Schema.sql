-- The PointUtilities database (SQLite). GUIDs are stored as text.
CREATE TABLE DB (
    DatabaseId GUID PRIMARY KEY, Description TEXT, DBVersion TEXT, Projection INTEGER,
    ReOrder BOOLEAN, UpdateSecondary BOOLEAN, UpdateLatLon BOOLEAN, UpdateGeom BOOLEAN, UpdateWKT BOOLEAN,
    ACodes TEXT, CreatedByUserId GUID, CreatedDate DATETIME, UpdateByUserId GUID, UpdateDate DATETIME);

CREATE TABLE Points (
    PointId GUID PRIMARY KEY, ProjectId GUID,
    Projection1 INTEGER, X1 DOUBLE, Y1 DOUBLE, Z1 DOUBLE,
    Projection2 INTEGER, X2 DOUBLE, Y2 DOUBLE, Z2 DOUBLE, Longitude DOUBLE, Latitude DOUBLE,
    CoordinateMethod1 TEXT, CoordinateSource1 TEXT, CoordinateQuality1 TEXT,
    CoordinateMethod2 TEXT, CoordinateSource2 TEXT, CoordinateQuality2 TEXT);

CREATE TABLE Areas (
    AreaId GUID PRIMARY KEY, ProjectId GUID, Area TEXT, Description TEXT, Projection INTEGER,
    XMin DOUBLE, YMin DOUBLE, XMax DOUBLE, YMax DOUBLE, sAreaId GUID, PhaseId GUID, SelectionId GUID,
    "Primary" BOOLEAN, ProjectPointsOnly BOOLEAN, Overwrite BOOLEAN, DBId2 GUID, DrawingId GUID,
    Report TEXT, Enclosure TEXT, Wkt TEXT, Active BOOLEAN, DataSourceId GUID);

CREATE TABLE AreaVertices (AreaVertexId GUID PRIMARY KEY, AreaId GUID, Sequence INTEGER, X DOUBLE, Y DOUBLE);

CREATE TABLE Selections (SelectionId GUID PRIMARY KEY, ProjectId GUID, Selection TEXT);

CREATE TABLE SelectionIds (SelectionId GUID, PointId GUID, PRIMARY KEY (SelectionId, PointId));

CREATE TABLE Projections (Projection INTEGER PRIMARY KEY, Wkt TEXT);

INSERT INTO Projections VALUES (4326, 'GEOGCS["WGS 84",DATUM["WGS_1984",SPHEROID["WGS 84",6378137,298.257223563,AUTHORITY["EPSG","7030"]],AUTHORITY["EPSG","6326"]],PRIMEM["Greenwich",0,AUTHORITY["EPSG","8901"]],UNIT["degree",0.0174532925199433,AUTHORITY["EPSG","9122"]],AUTHORITY["EPSG","4326"]]');
INSERT INTO Projections VALUES (32633, 'PROJCS["WGS 84 / UTM zone 33N",GEOGCS["WGS 84",DATUM["WGS_1984",SPHEROID["WGS 84",6378137,298.257223563,AUTHORITY["EPSG","7030"]],AUTHORITY["EPSG","6326"]],PRIMEM["Greenwich",0,AUTHORITY["EPSG","8901"]],UNIT["degree",0.0174532925199433,AUTHORITY["EPSG","9122"]],AUTHORITY["EPSG","4326"]],PROJECTION["Transverse_Mercator"],PARAMETER["latitude_of_origin",0],PARAMETER["central_meridian",15],PARAMETER["scale_factor",0.9996],PARAMETER["false_easting",500000],PARAMETER["false_northing",0],UNIT["metre",1,AUTHORITY["EPSG","9001"]],AXIS["Easting",EAST],AXIS["Northing",NORTH],AUTHORITY["EPSG","32633"]]');
