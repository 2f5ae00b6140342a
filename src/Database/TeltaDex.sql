-- TeltaDex shop schema for PostgreSQL: the tables, and one function for each stored procedure the
-- library calls. Each function takes its parameters under the exact names the code sends (quoted,
-- without '@'), so Npgsql calls them as SELECT * FROM name("Param" := value, ...).

-- Keys: one row a key name, raised in one statement (Globals.GetKeys).
CREATE TABLE nsf_Keys (KeyName text PRIMARY KEY, KeyValue integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_Globals_GetKeys("KeyName" text) RETURNS integer LANGUAGE sql AS $$
  INSERT INTO nsf_Keys AS k (KeyName, KeyValue) VALUES ("KeyName", 1)
  ON CONFLICT (KeyName) DO UPDATE SET KeyValue = k.KeyValue + 1 RETURNING k.KeyValue $$;

-- Brand
CREATE TABLE nsf_Brand (BrandID integer PRIMARY KEY, Brand text NOT NULL DEFAULT '', Manufacturer text NOT NULL DEFAULT '',
  Description text NOT NULL DEFAULT '', ItemOrder integer NOT NULL DEFAULT 0, LogoPath text NOT NULL DEFAULT '',
  IsValid boolean NOT NULL DEFAULT true, URL text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_Brand_GetBrandList() RETURNS SETOF nsf_Brand LANGUAGE sql AS $$
  SELECT * FROM nsf_Brand ORDER BY ItemOrder, BrandID $$;
CREATE FUNCTION nsf_Brand_GetBrand("BrandID" integer) RETURNS SETOF nsf_Brand LANGUAGE sql AS $$
  SELECT * FROM nsf_Brand WHERE BrandID = "BrandID" $$;
CREATE FUNCTION nsf_Brand_AddBrand("BrandID" text, "BrandName" text, "Manufacturer" text, "Description" text, "ItemOrder" integer,
  "LogoPath" text, "IsValid" boolean, "URL" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Brand VALUES ("BrandID"::integer, "BrandName", coalesce("Manufacturer", ''), coalesce("Description", ''), "ItemOrder",
    coalesce("LogoPath", ''), "IsValid", coalesce("URL", '')) $$;
CREATE FUNCTION nsf_Brand_UpdateBrand("BrandID" text, "BrandName" text, "Manufacturer" text, "Description" text, "ItemOrder" integer,
  "LogoPath" text, "IsValid" boolean, "URL" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Brand SET Brand = "BrandName", Manufacturer = coalesce("Manufacturer", ''), Description = coalesce("Description", ''),
    ItemOrder = "ItemOrder", LogoPath = coalesce("LogoPath", ''), IsValid = "IsValid", URL = coalesce("URL", '')
  WHERE BrandID = "BrandID"::integer $$;
CREATE FUNCTION nsf_Brand_UpdateBrandQuick("BrandID" integer, "ItemOrder" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Brand SET ItemOrder = "ItemOrder", IsValid = "IsValid" WHERE BrandID = "BrandID" $$;
CREATE FUNCTION nsf_Brand_DeleteBrand("BrandID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_Brand WHERE BrandID = "BrandID" $$;
