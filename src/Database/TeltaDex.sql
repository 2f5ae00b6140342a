-- TeltaDex shop schema for PostgreSQL: the tables, and one function for each stored procedure the
-- library calls. Each function takes its parameters under the exact names the code sends (quoted,
-- without '@'), so Npgsql calls them as SELECT * FROM name("Param" := value, ...). Where one
-- procedure serves rows and a count (IsCount, IsReCount), the count comes back in the first column.
SET check_function_bodies = off;

-- Keys: one row a key name, raised in one statement (Globals.GetKeys).
CREATE TABLE nsf_Keys (KeyName text PRIMARY KEY, KeyValue integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_Globals_GetKeys("KeyName" text) RETURNS integer LANGUAGE sql AS $$
  INSERT INTO nsf_Keys AS k (KeyName, KeyValue) VALUES ("KeyName", 1)
  ON CONFLICT (KeyName) DO UPDATE SET KeyValue = k.KeyValue + 1 RETURNING k.KeyValue $$;

-- The rows of rowType's table that match cond (SQL text, as the callers pass it), sorted by sortBy
-- and then keyName, one page of them (a pageSize of NULL gives all). With isCount, one row whose
-- keyName column holds the number of matching rows.
CREATE FUNCTION nsf_f_GetPage(rowType anyelement, cond text, sortBy text, isDesc boolean, pageSize integer, pageIndex integer,
  isCount boolean, keyName text) RETURNS SETOF anyelement LANGUAGE plpgsql AS $$
DECLARE source text := pg_typeof(rowType)::text || ' WHERE ' || coalesce(nullif(trim(cond), ''), 'true');
BEGIN
  IF isCount THEN
    RETURN QUERY EXECUTE 'SELECT * FROM jsonb_populate_record($1, jsonb_build_object($2, (SELECT count(*) FROM ' || source || ')))'
      USING rowType, lower(keyName);
  ELSE
    RETURN QUERY EXECUTE 'SELECT * FROM ' || source || ' ORDER BY ' || sortBy || CASE WHEN isDesc THEN ' DESC' ELSE '' END || ', ' || keyName
      || ' LIMIT $1 OFFSET $2' USING pageSize, (pageIndex - 1) * pageSize;
  END IF;
END $$;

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

-- Category: -1 is the root; the tree helper gives a category and all below it.
CREATE TABLE nsf_Category (CategoryID integer PRIMARY KEY, CategoryName text NOT NULL DEFAULT '', CategoryFatherID integer NOT NULL DEFAULT -1,
  Description text NOT NULL DEFAULT '', ItemOrder integer NOT NULL DEFAULT 0, ImagePath text NOT NULL DEFAULT '', IsValid boolean NOT NULL DEFAULT true,
  MetaDescription text NOT NULL DEFAULT '', MetaKeywords text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_f_GetCategoryTree(categoryID integer) RETURNS TABLE(CategoryID integer, Depth integer) LANGUAGE sql AS $$
  WITH RECURSIVE t(id, depth) AS (SELECT $1, 0 UNION ALL SELECT c.CategoryID, t.depth + 1 FROM nsf_Category c JOIN t ON c.CategoryFatherID = t.id)
  SELECT id, depth FROM t $$;
CREATE FUNCTION nsf_Category_AddCategory("CategoryID" text, "CategoryName" text, "CategoryFatherID" integer, "Description" text, "ItemOrder" integer,
  "ImagePath" text, "IsValid" boolean, "MetaDescription" text, "MetaKeywords" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Category VALUES ("CategoryID"::integer, "CategoryName", "CategoryFatherID", coalesce("Description", ''), "ItemOrder",
    coalesce("ImagePath", ''), "IsValid", coalesce("MetaDescription", ''), coalesce("MetaKeywords", '')) $$;
CREATE FUNCTION nsf_Category_UpdateCategory("CategoryID" text, "CategoryName" text, "CategoryFatherID" integer, "Description" text, "ItemOrder" integer,
  "ImagePath" text, "IsValid" boolean, "MetaDescription" text, "MetaKeywords" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Category SET CategoryName = "CategoryName", CategoryFatherID = "CategoryFatherID", Description = coalesce("Description", ''),
    ItemOrder = "ItemOrder", ImagePath = coalesce("ImagePath", ''), IsValid = "IsValid", MetaDescription = coalesce("MetaDescription", ''),
    MetaKeywords = coalesce("MetaKeywords", '') WHERE CategoryID = "CategoryID"::integer $$;
CREATE FUNCTION nsf_Category_UpdateCategoryQuick("CategoryID" text, "ItemOrder" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Category SET ItemOrder = "ItemOrder", IsValid = "IsValid" WHERE CategoryID = "CategoryID"::integer $$;
CREATE FUNCTION nsf_Category_DeleteCategory("CategoryID" text) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_Category WHERE CategoryID = "CategoryID"::integer $$;
CREATE FUNCTION nsf_Category_GetCategory("CategoryID" integer) RETURNS SETOF nsf_Category LANGUAGE sql AS $$
  SELECT * FROM nsf_Category WHERE CategoryID = "CategoryID" $$;
-- Called with the id as text (IsValidCategoryFatherID): the category and every category below it.
CREATE FUNCTION nsf_Category_GetCategory("CategoryID" text) RETURNS SETOF nsf_Category LANGUAGE sql AS $$
  SELECT c.* FROM nsf_Category c JOIN nsf_f_GetCategoryTree("CategoryID"::integer) t ON t.CategoryID = c.CategoryID ORDER BY t.Depth $$;
-- -2 gives every category, any other id the children of that father.
CREATE FUNCTION nsf_Category_GetCategoryList("CategoryFatherID" integer) RETURNS SETOF nsf_Category LANGUAGE sql AS $$
  SELECT * FROM nsf_Category WHERE "CategoryFatherID" = -2 OR CategoryFatherID = "CategoryFatherID" ORDER BY ItemOrder, CategoryID $$;
CREATE FUNCTION nsf_Category_GetCategoryChildList("categoryID" integer) RETURNS TABLE(CategoryID integer) LANGUAGE sql AS $$
  SELECT CategoryID FROM nsf_f_GetCategoryTree("categoryID") WHERE Depth > 0 ORDER BY Depth, CategoryID $$;
-- The path from the top category down to this one.
CREATE FUNCTION nsf_Category_GetCategoryFatherList("CategoryID" integer) RETURNS TABLE(CategoryID integer, CategoryName text) LANGUAGE sql AS $$
  WITH RECURSIVE p(id, name, father, depth) AS (
    SELECT CategoryID, CategoryName, CategoryFatherID, 0 FROM nsf_Category WHERE CategoryID = "CategoryID"
    UNION ALL SELECT c.CategoryID, c.CategoryName, c.CategoryFatherID, p.depth + 1 FROM nsf_Category c JOIN p ON c.CategoryID = p.father)
  SELECT id, name FROM p ORDER BY depth DESC $$;
CREATE FUNCTION nsf_Category_GetNProductbyCategory("CategoryID" integer) RETURNS integer LANGUAGE sql AS $$
  SELECT count(*)::integer FROM nsf_f_GetProductIDByCategoryID("CategoryID") $$;

-- Feature groups, items and their selectable values.
CREATE TABLE nsf_FeatureGroup (FeatureGroupID integer PRIMARY KEY, FeatureGroupName text NOT NULL DEFAULT '', Description text NOT NULL DEFAULT '',
  ItemOrder integer NOT NULL DEFAULT 0, IsValid boolean NOT NULL DEFAULT true);
CREATE FUNCTION nsf_Feature_GetFeatureGroupList() RETURNS SETOF nsf_FeatureGroup LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureGroup ORDER BY ItemOrder, FeatureGroupID $$;
CREATE FUNCTION nsf_Feature_GetFeatureGroup("FeatureGroupID" integer) RETURNS SETOF nsf_FeatureGroup LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureGroup WHERE FeatureGroupID = "FeatureGroupID" $$;
CREATE FUNCTION nsf_GetProductFeatureGroup("FeatureGroupID" integer) RETURNS SETOF nsf_FeatureGroup LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureGroup WHERE FeatureGroupID = "FeatureGroupID" $$;
CREATE FUNCTION nsf_Feature_AddFeatureGroup("FeatureGroupID" integer, "FeatureGroupName" text, "Description" text, "ItemOrder" integer, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_FeatureGroup VALUES ("FeatureGroupID", "FeatureGroupName", "Description", "ItemOrder", "IsValid") $$;
-- IsQuick changes only the order and the valid flag.
CREATE FUNCTION nsf_Feature_UpdateFeatureGroup("FeatureGroupID" integer, "FeatureGroupName" text, "Description" text, "ItemOrder" integer,
  "IsValid" boolean, "IsQuick" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_FeatureGroup SET ItemOrder = "ItemOrder", IsValid = "IsValid",
    FeatureGroupName = CASE WHEN "IsQuick" THEN FeatureGroupName ELSE "FeatureGroupName" END,
    Description = CASE WHEN "IsQuick" THEN Description ELSE "Description" END
  WHERE FeatureGroupID = "FeatureGroupID" $$;
CREATE TABLE nsf_FeatureItem (FeatureID integer PRIMARY KEY, FeatureGroupID integer NOT NULL DEFAULT 0, FeatureName text NOT NULL DEFAULT '',
  DataType integer NOT NULL DEFAULT 0, Description text NOT NULL DEFAULT '', SelectType integer NOT NULL DEFAULT 0, IsSearch boolean NOT NULL DEFAULT false,
  IsValid boolean NOT NULL DEFAULT true, ItemOrder integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_Feature_GetFeatureItemList("FeatureGroupID" integer, "IsCount" boolean) RETURNS SETOF nsf_FeatureItem LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureItem WHERE NOT "IsCount" AND FeatureGroupID = "FeatureGroupID"
  UNION ALL SELECT * FROM jsonb_populate_record(NULL::nsf_FeatureItem, jsonb_build_object('featureid',
    (SELECT count(*) FROM nsf_FeatureItem WHERE FeatureGroupID = "FeatureGroupID"))) WHERE "IsCount"
  ORDER BY ItemOrder, FeatureID $$;
CREATE FUNCTION nsf_Feature_GetFeatureItem("FeatureID" integer) RETURNS SETOF nsf_FeatureItem LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureItem WHERE FeatureID = "FeatureID" $$;
CREATE FUNCTION nsf_Feature_AddFeatureItem("FeatureID" integer, "FeatureGroupID" integer, "FeatureName" text, "DataType" integer, "Description" text,
  "SelectType" integer, "IsSearch" boolean, "IsValid" boolean, "ItemOrder" integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_FeatureItem VALUES ("FeatureID", "FeatureGroupID", "FeatureName", "DataType", coalesce("Description", ''), "SelectType",
    "IsSearch", "IsValid", "ItemOrder") $$;
CREATE FUNCTION nsf_Feature_UpdateFeatureItem("FeatureID" integer, "FeatureName" text, "DataType" integer, "Description" text, "SelectType" integer,
  "IsSearch" boolean, "IsValid" boolean, "ItemOrder" integer, "IsQuick" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_FeatureItem SET ItemOrder = "ItemOrder", IsValid = "IsValid",
    FeatureName = CASE WHEN "IsQuick" THEN FeatureName ELSE "FeatureName" END,
    DataType = CASE WHEN "IsQuick" THEN DataType ELSE "DataType" END,
    Description = CASE WHEN "IsQuick" THEN Description ELSE "Description" END,
    SelectType = CASE WHEN "IsQuick" THEN SelectType ELSE "SelectType" END,
    IsSearch = CASE WHEN "IsQuick" THEN IsSearch ELSE "IsSearch" END
  WHERE FeatureID = "FeatureID" $$;
CREATE TABLE nsf_FeatureSelect (FeatureSelectID integer PRIMARY KEY, FeatureID integer NOT NULL DEFAULT 0, FeatureValue text NOT NULL DEFAULT '',
  IsValid boolean NOT NULL DEFAULT true);
CREATE FUNCTION nsf_Feature_GetFeatureSelectList("FeatureID" integer) RETURNS SETOF nsf_FeatureSelect LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureSelect WHERE FeatureID = "FeatureID" ORDER BY FeatureSelectID $$;
CREATE FUNCTION nsf_Feature_AddFeatureSelect("FeatureSelectID" integer, "FeatureID" integer, "FeatureValue" text, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_FeatureSelect VALUES ("FeatureSelectID", "FeatureID", "FeatureValue", "IsValid") $$;
CREATE FUNCTION nsf_Feature_UpdateFeatureSelect("FeatureSelectID" integer, "FeatureValue" text, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_FeatureSelect SET FeatureValue = "FeatureValue", IsValid = "IsValid" WHERE FeatureSelectID = "FeatureSelectID" $$;

-- Currency
CREATE TABLE nsf_Currency (CurrencyID integer PRIMARY KEY, Code text NOT NULL DEFAULT '', Description text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_Currency_GetCurrencyList() RETURNS SETOF nsf_Currency LANGUAGE sql AS $$ SELECT * FROM nsf_Currency ORDER BY CurrencyID $$;
CREATE FUNCTION nsf_Currency_GetCurrency("CurrencyID" integer) RETURNS SETOF nsf_Currency LANGUAGE sql AS $$
  SELECT * FROM nsf_Currency WHERE CurrencyID = "CurrencyID" $$;
CREATE FUNCTION nsf_Currency_AddCurrency("CurrencyID" integer, "Description" text, "Code" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Currency VALUES ("CurrencyID", "Code", coalesce("Description", '')) $$;
CREATE FUNCTION nsf_Currency_UpdateCurrency("CurrencyID" integer, "Code" text, "Description" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Currency SET Code = "Code", Description = coalesce("Description", '') WHERE CurrencyID = "CurrencyID" $$;
CREATE FUNCTION nsf_Currency_DeleteCurrency("CurrencyID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_Currency WHERE CurrencyID = "CurrencyID" $$;

-- Ad
CREATE TABLE nsf_Ad (AdID integer PRIMARY KEY, PageName text NOT NULL DEFAULT '', Placement integer NOT NULL DEFAULT 0, AdText text NOT NULL DEFAULT '',
  DateExpire date NOT NULL DEFAULT current_date, IsValid boolean NOT NULL DEFAULT true);
CREATE FUNCTION nsf_Ad_GetAdList("PageName" text, "Placement" integer) RETURNS SETOF nsf_Ad LANGUAGE sql AS $$
  SELECT * FROM nsf_Ad WHERE PageName = "PageName" AND Placement = "Placement" ORDER BY AdID $$;
CREATE FUNCTION nsf_Ad_GetAdInfo("AdID" integer) RETURNS SETOF nsf_Ad LANGUAGE sql AS $$ SELECT * FROM nsf_Ad WHERE AdID = "AdID" $$;
CREATE FUNCTION nsf_Ad_AddAd("AdID" integer, "PageName" text, "Placement" integer, "AdText" text, "DateExpire" date, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Ad VALUES ("AdID", "PageName", "Placement", coalesce("AdText", ''), "DateExpire", "IsValid") $$;
CREATE FUNCTION nsf_Ad_UpdateAd("AdID" integer, "AdText" text, "DateExpire" date, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Ad SET AdText = coalesce("AdText", ''), DateExpire = "DateExpire", IsValid = "IsValid" WHERE AdID = "AdID" $$;
CREATE FUNCTION nsf_Ad_DeleteAd("AdID" integer) RETURNS void LANGUAGE sql AS $$ DELETE FROM nsf_Ad WHERE AdID = "AdID" $$;

-- Speed bar
CREATE TABLE nsf_SpeedBar (BarID integer PRIMARY KEY, Title text NOT NULL DEFAULT '', URL text NOT NULL DEFAULT '', ToolTip text NOT NULL DEFAULT '',
  ItemOrder integer NOT NULL DEFAULT 0, IsValid boolean NOT NULL DEFAULT true, Css text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_SpeedBar_GetSpeedBarList() RETURNS SETOF nsf_SpeedBar LANGUAGE sql AS $$ SELECT * FROM nsf_SpeedBar ORDER BY ItemOrder, BarID $$;
CREATE FUNCTION nsf_SpeedBar_GetSpeedBar("BarID" integer) RETURNS SETOF nsf_SpeedBar LANGUAGE sql AS $$
  SELECT * FROM nsf_SpeedBar WHERE BarID = "BarID" $$;
CREATE FUNCTION nsf_SpeedBar_AddSpeedBar("BarID" integer, "Title" text, "URL" text, "ToolTip" text, "ItemOrder" integer, "IsValid" boolean, "Css" text)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_SpeedBar VALUES ("BarID", "Title", coalesce("URL", ''), coalesce("ToolTip", ''), "ItemOrder", "IsValid", coalesce("Css", '')) $$;
CREATE FUNCTION nsf_SpeedBar_UpdateSpeedBar("BarID" integer, "Title" text, "URL" text, "ToolTip" text, "ItemOrder" integer, "IsValid" boolean, "Css" text)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpeedBar SET Title = "Title", URL = coalesce("URL", ''), ToolTip = coalesce("ToolTip", ''), ItemOrder = "ItemOrder", IsValid = "IsValid",
    Css = coalesce("Css", '') WHERE BarID = "BarID" $$;
CREATE FUNCTION nsf_SpeedBar_UpdateSpeedBarQuick("BarID" integer, "ItemOrder" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpeedBar SET ItemOrder = "ItemOrder", IsValid = "IsValid" WHERE BarID = "BarID" $$;
CREATE FUNCTION nsf_SpeedBar_DeleteSpeedBar("BarID" integer) RETURNS void LANGUAGE sql AS $$ DELETE FROM nsf_SpeedBar WHERE BarID = "BarID" $$;

-- Product
CREATE TABLE nsf_Product (ProductID integer PRIMARY KEY, ProductCode text NOT NULL DEFAULT '', ProductName text NOT NULL DEFAULT '',
  ProductType integer NOT NULL DEFAULT 0, CategoryID integer NOT NULL DEFAULT -1, Description text NOT NULL DEFAULT '', Unit text NOT NULL DEFAULT '',
  Price numeric NOT NULL DEFAULT 0, ListPrice numeric NOT NULL DEFAULT 0, StorageQty integer NOT NULL DEFAULT 0, StorageQtyLimit integer NOT NULL DEFAULT 0,
  MinOrderAmount integer NOT NULL DEFAULT 0, Weight numeric NOT NULL DEFAULT 0, IsStorageAlert boolean NOT NULL DEFAULT false,
  IsFreeshipping boolean NOT NULL DEFAULT false, IsSpecialOffer boolean NOT NULL DEFAULT false, IsSellWell boolean NOT NULL DEFAULT false,
  IsValid boolean NOT NULL DEFAULT true, IsNewArrival boolean NOT NULL DEFAULT false, IsGlobalDiscounts boolean NOT NULL DEFAULT false,
  FeatureGroupID integer NOT NULL DEFAULT 0, ManufacturerID integer NOT NULL DEFAULT 0, IsCommend boolean NOT NULL DEFAULT false,
  ShopID integer NOT NULL DEFAULT 0, agencyFee numeric NOT NULL DEFAULT 0, InternalShippingFee numeric NOT NULL DEFAULT 0,
  InternationalShippingFee numeric NOT NULL DEFAULT 0, CurrencyID integer NOT NULL DEFAULT 0, ProductURL text NOT NULL DEFAULT '',
  AttributeXML text NOT NULL DEFAULT '', ItemOrder integer NOT NULL DEFAULT 0);
-- Images (Type 0 is the normal image), feature values and reviews are written by the shop's other tools.
CREATE TABLE nsf_ProductImage (ImageID serial PRIMARY KEY, ProductID integer NOT NULL, ImagePath text NOT NULL DEFAULT '', Type integer NOT NULL DEFAULT 0);
CREATE TABLE nsf_ProductFeature (ProductID integer NOT NULL, FeatureID integer NOT NULL, FeatureValue text NOT NULL DEFAULT '', PRIMARY KEY (ProductID, FeatureID));
CREATE TABLE nsf_ProductReview (ReviewID serial PRIMARY KEY, ProductID integer NOT NULL, Rating integer NOT NULL DEFAULT 0, IsRecommend boolean NOT NULL DEFAULT false);
CREATE TABLE nsf_ProductCategory (ProductID integer NOT NULL, CategoryID integer NOT NULL, PRIMARY KEY (ProductID, CategoryID));
CREATE VIEW nsf_ProductList AS SELECT p.*, coalesce((SELECT i.ImagePath FROM nsf_ProductImage i WHERE i.ProductID = p.ProductID AND i.Type = 0
  ORDER BY i.ImageID LIMIT 1), '') AS ImagePath FROM nsf_Product p;
-- The products of a category and of every category below it, by their own category or by nsf_ProductCategory.
CREATE FUNCTION nsf_f_GetProductIDByCategoryID(categoryID integer) RETURNS TABLE(ProductID integer) LANGUAGE sql AS $$
  SELECT p.ProductID FROM nsf_Product p JOIN nsf_f_GetCategoryTree($1) t ON t.CategoryID = p.CategoryID
  UNION SELECT c.ProductID FROM nsf_ProductCategory c JOIN nsf_f_GetCategoryTree($1) t ON t.CategoryID = c.CategoryID $$;
CREATE FUNCTION nsf_Product_AddProduct("ProductID" integer, "ProductCode" text, "ProductName" text, "ProductType" integer, "CategoryID" integer,
  "Description" text, "Unit" text, "Price" numeric, "ListPrice" numeric, "StorageQty" integer, "StorageQtyLimit" integer, "MinOrderAmount" integer,
  "Weight" numeric, "IsStorageAlert" boolean, "IsFreeshipping" boolean, "IsSpecialOffer" boolean, "IsSellWell" boolean, "IsValid" boolean,
  "IsNewArrival" boolean, "IsGlobalDiscounts" boolean, "ManufacturerID" integer, "IsCommend" boolean, "ShopID" integer, "agencyFee" numeric,
  "InternalShippingFee" numeric, "InternationalShippingFee" numeric, "CurrencyID" integer, "ProductURL" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Product (ProductID, ProductCode, ProductName, ProductType, CategoryID, Description, Unit, Price, ListPrice, StorageQty,
    StorageQtyLimit, MinOrderAmount, Weight, IsStorageAlert, IsFreeshipping, IsSpecialOffer, IsSellWell, IsValid, IsNewArrival, IsGlobalDiscounts,
    ManufacturerID, IsCommend, ShopID, agencyFee, InternalShippingFee, InternationalShippingFee, CurrencyID, ProductURL)
  VALUES ("ProductID", coalesce("ProductCode", ''), "ProductName", "ProductType", "CategoryID", coalesce("Description", ''), coalesce("Unit", ''),
    "Price", "ListPrice", "StorageQty", "StorageQtyLimit", "MinOrderAmount", "Weight", "IsStorageAlert", "IsFreeshipping", "IsSpecialOffer",
    "IsSellWell", "IsValid", "IsNewArrival", "IsGlobalDiscounts", "ManufacturerID", "IsCommend", "ShopID", "agencyFee", "InternalShippingFee",
    "InternationalShippingFee", "CurrencyID", coalesce("ProductURL", '')) $$;
CREATE FUNCTION nsf_Product_UpdateProduct("ProductID" integer, "ProductCode" text, "ProductName" text, "ProductType" integer, "CategoryID" text,
  "Description" text, "Unit" text, "Price" numeric, "ListPrice" numeric, "StorageQty" integer, "StorageQtyLimit" integer, "MinOrderAmount" integer,
  "Weight" numeric, "IsStorageAlert" boolean, "IsFreeshipping" boolean, "IsSpecialOffer" boolean, "IsSellWell" boolean, "IsValid" boolean,
  "IsNewArrival" boolean, "IsGlobalDiscounts" boolean, "FeatureGroupID" integer, "ManufacturerID" integer, "IsCommend" boolean, "ShopID" integer,
  "agencyFee" numeric, "InternalShippingFee" numeric, "InternationalShippingFee" numeric, "CurrencyID" integer, "ProductURL" text)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Product SET ProductCode = coalesce("ProductCode", ''), ProductName = "ProductName", ProductType = "ProductType",
    CategoryID = "CategoryID"::integer, Description = coalesce("Description", ''), Unit = coalesce("Unit", ''), Price = "Price", ListPrice = "ListPrice",
    StorageQty = "StorageQty", StorageQtyLimit = "StorageQtyLimit", MinOrderAmount = "MinOrderAmount", Weight = "Weight",
    IsStorageAlert = "IsStorageAlert", IsFreeshipping = "IsFreeshipping", IsSpecialOffer = "IsSpecialOffer", IsSellWell = "IsSellWell",
    IsValid = "IsValid", IsNewArrival = "IsNewArrival", IsGlobalDiscounts = "IsGlobalDiscounts", FeatureGroupID = "FeatureGroupID",
    ManufacturerID = "ManufacturerID", IsCommend = "IsCommend", ShopID = "ShopID", agencyFee = "agencyFee",
    InternalShippingFee = "InternalShippingFee", InternationalShippingFee = "InternationalShippingFee", CurrencyID = "CurrencyID",
    ProductURL = coalesce("ProductURL", '') WHERE ProductID = "ProductID" $$;
CREATE FUNCTION nsf_Product_UpdateProductQuick("ProductID" integer, "IsSpecialOffer" boolean, "IsSellWell" boolean, "IsValid" boolean,
  "IsNewArrival" boolean, "IsCommend" boolean, "ItemOrder" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Product SET IsSpecialOffer = "IsSpecialOffer", IsSellWell = "IsSellWell", IsValid = "IsValid", IsNewArrival = "IsNewArrival",
    IsCommend = "IsCommend", ItemOrder = "ItemOrder" WHERE ProductID = "ProductID" $$;
CREATE FUNCTION nsf_Product_DeleteProduct("ProductID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ProductCategory WHERE ProductID = "ProductID";
  DELETE FROM nsf_Product WHERE ProductID = "ProductID" $$;
CREATE FUNCTION nsf_Product_DeleteProductImage("ID" integer, "IsProductID" boolean) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ProductImage WHERE CASE WHEN "IsProductID" THEN ProductID ELSE ImageID END = "ID" $$;
CREATE FUNCTION nsf_Product_GetProduct("ProductID" integer) RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_ProductList WHERE ProductID = "ProductID" $$;
-- A page of products: strWhere is SQL text, fldName the sort column, OrderType true for descending. IsReCount gives the count.
CREATE FUNCTION nsf_Product_GetProductList("fldName" text, "OrderType" boolean, "IsReCount" boolean DEFAULT false, "PageSize" integer DEFAULT 0,
  "PageIndex" integer DEFAULT 1, "strWhere" text DEFAULT '') RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_ProductList, "strWhere", "fldName", "OrderType", "PageSize", "PageIndex", "IsReCount", 'ProductID') $$;
CREATE FUNCTION nsf_Product_GetProductIDByCategoryID("CategoryID" integer) RETURNS TABLE(ProductID integer) LANGUAGE sql AS $$
  SELECT ProductID FROM nsf_f_GetProductIDByCategoryID("CategoryID") ORDER BY ProductID $$;
CREATE FUNCTION nsf_Product_GetCategoryID("ProductID" integer) RETURNS SETOF integer LANGUAGE sql AS $$
  SELECT CategoryID FROM nsf_Product WHERE ProductID = "ProductID" $$;
CREATE FUNCTION nsf_Product_GetAttributeXML("ProductID" integer) RETURNS text LANGUAGE sql AS $$
  SELECT AttributeXML FROM nsf_Product WHERE ProductID = "ProductID" $$;
CREATE FUNCTION nsf_Product_UpdateAttributeXML("ProductID" integer, "AttributeXML" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Product SET AttributeXML = coalesce("AttributeXML", '') WHERE ProductID = "ProductID" $$;
CREATE FUNCTION nsf_Product_GetProductImageList("productID" integer, "Type" integer) RETURNS SETOF nsf_ProductImage LANGUAGE sql AS $$
  SELECT * FROM nsf_ProductImage WHERE ProductID = "productID" AND Type = "Type" ORDER BY ImageID $$;
CREATE FUNCTION nsf_Product_GetProductFeature("ProductID" integer) RETURNS TABLE(FeatureName text, FeatureValue text) LANGUAGE sql AS $$
  SELECT i.FeatureName, f.FeatureValue FROM nsf_ProductFeature f JOIN nsf_FeatureItem i ON i.FeatureID = f.FeatureID
  WHERE f.ProductID = "ProductID" ORDER BY i.ItemOrder, i.FeatureID $$;
CREATE FUNCTION nsf_Product_GetProductrating("productID" integer) RETURNS TABLE(Rating numeric, RatingQty integer, RecommendQty integer) LANGUAGE sql AS $$
  SELECT coalesce(avg(r.Rating), 0), count(*)::integer, count(*) FILTER (WHERE r.IsRecommend)::integer FROM nsf_ProductReview r
  WHERE r.ProductID = "productID" $$;
-- Showcase lists: valid products of a category (and below) that carry the flag.
CREATE FUNCTION nsf_f_GetShowcase(categoryID integer) RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_ProductList WHERE IsValid AND ProductID IN (SELECT ProductID FROM nsf_f_GetProductIDByCategoryID($1)) ORDER BY ItemOrder, ProductID $$;
CREATE FUNCTION nsf_Product_GetSellWellProducts("CategoryID" integer) RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetShowcase("CategoryID") WHERE IsSellWell $$;
CREATE FUNCTION nsf_Product_GetNewArrivalProducts("CategoryID" integer) RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetShowcase("CategoryID") WHERE IsNewArrival $$;
CREATE FUNCTION nsf_Product_GetSpecialOfferProducts("CategoryID" integer) RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetShowcase("CategoryID") WHERE IsSpecialOffer $$;
CREATE FUNCTION nsf_Product_GetCommendProducts("CategoryID" integer) RETURNS SETOF nsf_ProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetShowcase("CategoryID") WHERE IsCommend $$;
-- Product categories
CREATE FUNCTION nsf_Product_AddProductCategory("CategoryID" integer, "ProductID" integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ProductCategory VALUES ("ProductID", "CategoryID") ON CONFLICT DO NOTHING $$;
CREATE FUNCTION nsf_Product_DeleteProductCategory("CategoryID" integer, "ProductID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ProductCategory WHERE ProductID = "ProductID" AND CategoryID = "CategoryID" $$;
CREATE FUNCTION nsf_Product_GetProductCategoryList("ProductID" integer) RETURNS TABLE(CategoryID integer) LANGUAGE sql AS $$
  SELECT c.CategoryID FROM nsf_ProductCategory c WHERE c.ProductID = "ProductID" ORDER BY c.CategoryID $$;
-- Descriptors
CREATE TABLE nsf_ProductDescriptor (DescriptorID integer PRIMARY KEY, ProductID integer NOT NULL DEFAULT 0, Title text NOT NULL DEFAULT '',
  Descriptor text NOT NULL DEFAULT '', IsBulletedList boolean NOT NULL DEFAULT false, ItemOrder integer NOT NULL DEFAULT 0, IsValid boolean NOT NULL DEFAULT true);
CREATE FUNCTION nsf_Product_AddProductDescriptor("DescriptorID" integer, "ProductID" integer, "Title" text, "Descriptor" text,
  "IsBulletedList" boolean, "ItemOrder" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ProductDescriptor VALUES ("DescriptorID", "ProductID", coalesce("Title", ''), coalesce("Descriptor", ''), "IsBulletedList",
    "ItemOrder", "IsValid") $$;
CREATE FUNCTION nsf_Product_UpdateProductDescriptor("DescriptorID" integer, "Descriptor" text, "IsBulletedList" boolean, "ItemOrder" integer,
  "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ProductDescriptor SET Descriptor = coalesce("Descriptor", ''), IsBulletedList = "IsBulletedList", ItemOrder = "ItemOrder",
    IsValid = "IsValid" WHERE DescriptorID = "DescriptorID" $$;
CREATE FUNCTION nsf_Product_DeleteProductDescriptor("DescriptorID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ProductDescriptor WHERE DescriptorID = "DescriptorID" $$;
CREATE FUNCTION nsf_Product_GetProductProductDescriptor("ProductID" integer) RETURNS SETOF nsf_ProductDescriptor LANGUAGE sql AS $$
  SELECT * FROM nsf_ProductDescriptor WHERE ProductID = "ProductID" ORDER BY ItemOrder, DescriptorID $$;
-- Links from product A to product B, listed as B's name, image and price.
CREATE TABLE nsf_ProductLinks (ProductLinksID integer PRIMARY KEY, ProductAID integer NOT NULL, ProductBID integer NOT NULL, LinkType integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_Product_AddProductLinks("ProductLinksID" integer, "ProductAID" integer, "ProductBID" integer, "LinkType" integer)
  RETURNS void LANGUAGE sql AS $$ INSERT INTO nsf_ProductLinks VALUES ("ProductLinksID", "ProductAID", "ProductBID", "LinkType") $$;
CREATE FUNCTION nsf_Product_UpdateProducLinks("ProductLinksID" integer, "LinkType" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ProductLinks SET LinkType = "LinkType" WHERE ProductLinksID = "ProductLinksID" $$;
CREATE FUNCTION nsf_Product_DeleteProductLinks("productLinksID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ProductLinks WHERE ProductLinksID = "productLinksID" $$;
CREATE FUNCTION nsf_Product_GetProductLinksList("ProductID" integer)
  RETURNS TABLE(ProductLinksID integer, LinkType integer, ProductID integer, ProductName text, ImagePath text, Price numeric) LANGUAGE sql AS $$
  SELECT l.ProductLinksID, l.LinkType, p.ProductID, p.ProductName, p.ImagePath, p.Price FROM nsf_ProductLinks l
  JOIN nsf_ProductList p ON p.ProductID = l.ProductBID WHERE l.ProductAID = "ProductID" ORDER BY l.ProductLinksID $$;
-- Featured products of a category: the product's columns with the featured row's ID, CategoryID, ItemOrder and IsValid.
CREATE TABLE nsf_FeatureProduct (ID serial PRIMARY KEY, ProductID integer NOT NULL, CategoryID integer NOT NULL DEFAULT -1,
  ItemOrder integer NOT NULL DEFAULT 0, IsValid boolean NOT NULL DEFAULT true);
CREATE VIEW nsf_FeatureProductList AS SELECT (jsonb_populate_record(p, jsonb_build_object('categoryid', f.CategoryID, 'itemorder', f.ItemOrder,
  'isvalid', f.IsValid))).*, f.ID FROM nsf_FeatureProduct f JOIN nsf_ProductList p ON p.ProductID = f.ProductID;
CREATE FUNCTION nsf_Product_GetFeatureProducts("CategoryID" integer) RETURNS SETOF nsf_FeatureProductList LANGUAGE sql AS $$
  SELECT * FROM nsf_FeatureProductList WHERE CategoryID = "CategoryID" ORDER BY ItemOrder, ID $$;
CREATE FUNCTION nsf_Product_AddFeatureProducts("ProductID" integer, "CategoryID" integer, "ItemOrder" integer, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_FeatureProduct (ProductID, CategoryID, ItemOrder, IsValid) VALUES ("ProductID", "CategoryID", "ItemOrder", "IsValid") $$;
CREATE FUNCTION nsf_Product_UpdateFeatureProducts("ID" integer, "ItemOrder" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_FeatureProduct SET ItemOrder = "ItemOrder", IsValid = "IsValid" WHERE ID = "ID" $$;
CREATE FUNCTION nsf_Product_DeleteFeatureProducts("ID" integer) RETURNS void LANGUAGE sql AS $$ DELETE FROM nsf_FeatureProduct WHERE ID = "ID" $$;
-- Attribute templates
CREATE TABLE nsf_ProductAttributeTemplate (ProductAttributeID integer PRIMARY KEY, AttributeName text NOT NULL DEFAULT '',
  SelectionList text NOT NULL DEFAULT '', Description text NOT NULL DEFAULT '', AttributeType integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_Product_AddProductAttributeTemplate("ProductAttributeID" integer, "AttributeName" text, "SelectionList" text,
  "Description" text, "AttributeType" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ProductAttributeTemplate VALUES ("ProductAttributeID", "AttributeName", coalesce("SelectionList", ''),
    coalesce("Description", ''), "AttributeType"::integer) $$;
CREATE FUNCTION nsf_Product_UpdateProductAttributeTemplate("ProductAttributeID" integer, "AttributeName" text, "SelectionList" text,
  "Description" text, "AttributeType" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ProductAttributeTemplate SET AttributeName = "AttributeName", SelectionList = coalesce("SelectionList", ''),
    Description = coalesce("Description", ''), AttributeType = "AttributeType"::integer WHERE ProductAttributeID = "ProductAttributeID" $$;
CREATE FUNCTION nsf_Product_DeleteProductAttributeTemplate("ProductAttributeID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ProductAttributeTemplate WHERE ProductAttributeID = "ProductAttributeID" $$;
CREATE FUNCTION nsf_Product_GetProductAttributeTemplateList() RETURNS SETOF nsf_ProductAttributeTemplate LANGUAGE sql AS $$
  SELECT * FROM nsf_ProductAttributeTemplate ORDER BY ProductAttributeID $$;
CREATE FUNCTION nsf_Product_GetProductAttributeTemplate("ProductAttributeID" integer) RETURNS SETOF nsf_ProductAttributeTemplate LANGUAGE sql AS $$
  SELECT * FROM nsf_ProductAttributeTemplate WHERE ProductAttributeID = "ProductAttributeID" $$;

-- Orders: lines, notes and a page list whose SqlWhere is SQL text.
CREATE TABLE nsf_Order (OrderID integer PRIMARY KEY, OrderNumber text NOT NULL DEFAULT '', UserName text NOT NULL DEFAULT '',
  ProductSubtotalFee numeric NOT NULL DEFAULT 0, DiscountFee numeric NOT NULL DEFAULT 0, CouponFee numeric NOT NULL DEFAULT 0,
  ShippingFee numeric NOT NULL DEFAULT 0, TotalFee numeric NOT NULL DEFAULT 0, OrderStatus integer NOT NULL DEFAULT 0,
  NeedInvoice boolean NOT NULL DEFAULT false, InvoiceTitle text NOT NULL DEFAULT '', ShippingMethodID integer NOT NULL DEFAULT 0,
  PaymentMethodID integer NOT NULL DEFAULT 0, OrderDate timestamp NOT NULL DEFAULT now(), SendDate timestamp, CustomerNote text NOT NULL DEFAULT '',
  ShipName text NOT NULL DEFAULT '', ShipAddress text NOT NULL DEFAULT '', ShipAddress2 text NOT NULL DEFAULT '', ShipAreaID text NOT NULL DEFAULT '',
  ShipArea text NOT NULL DEFAULT '', ShipCity text NOT NULL DEFAULT '', ShipState text NOT NULL DEFAULT '', ShipPostalCode text NOT NULL DEFAULT '',
  ShipCountry text NOT NULL DEFAULT '', ShipPhone text NOT NULL DEFAULT '', BillingName text NOT NULL DEFAULT '', BillingCountry text NOT NULL DEFAULT '',
  BillingState text NOT NULL DEFAULT '', BillingCity text NOT NULL DEFAULT '', BillingArea text NOT NULL DEFAULT '', BillingAddress text NOT NULL DEFAULT '',
  BillingPostalCode text NOT NULL DEFAULT '', BillingPhone text NOT NULL DEFAULT '', IsCancel boolean NOT NULL DEFAULT false);
CREATE FUNCTION nsf_Order_AddOrder("OrderID" integer, "OrderNumber" text, "UserName" text, "ProductSubtotalFee" numeric, "DiscountFee" numeric,
  "CouponFee" numeric, "ShippingFee" numeric, "TotalFee" numeric, "OrderStatus" integer, "NeedInvoice" boolean, "InvoiceTitle" text,
  "ShippingMethodID" integer, "PaymentMethodID" integer, "OrderDate" timestamp, "SendDate" timestamp, "CustomerNote" text, "ShipName" text,
  "ShipAddress" text, "ShipAddress2" text, "ShipAreaID" text, "ShipArea" text, "ShipCity" text, "ShipState" text, "ShipPostalCode" text,
  "ShipCountry" text, "ShipPhone" text, "BillingName" text, "BillingCountry" text, "BillingState" text, "BillingCity" text, "BillingArea" text,
  "BillingAddress" text, "BillingPostalCode" text, "BillingPhone" text, "IsCancel" boolean) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Order VALUES ("OrderID", "OrderNumber", coalesce("UserName", ''), "ProductSubtotalFee", "DiscountFee", "CouponFee", "ShippingFee",
    "TotalFee", "OrderStatus", "NeedInvoice", coalesce("InvoiceTitle", ''), "ShippingMethodID", "PaymentMethodID", "OrderDate", "SendDate",
    coalesce("CustomerNote", ''), coalesce("ShipName", ''), coalesce("ShipAddress", ''), coalesce("ShipAddress2", ''), coalesce("ShipAreaID", ''),
    coalesce("ShipArea", ''), coalesce("ShipCity", ''), coalesce("ShipState", ''), coalesce("ShipPostalCode", ''), coalesce("ShipCountry", ''),
    coalesce("ShipPhone", ''), coalesce("BillingName", ''), coalesce("BillingCountry", ''), coalesce("BillingState", ''), coalesce("BillingCity", ''),
    coalesce("BillingArea", ''), coalesce("BillingAddress", ''), coalesce("BillingPostalCode", ''), coalesce("BillingPhone", ''), "IsCancel") $$;
CREATE FUNCTION nsf_Order_GetOrder("orderID" text) RETURNS SETOF nsf_Order LANGUAGE sql AS $$
  SELECT * FROM nsf_Order WHERE OrderID = "orderID"::integer $$;
CREATE FUNCTION nsf_Order_GetOrderListByPage("pagesize" integer DEFAULT 0, "pageindex" integer DEFAULT 1, "OrderType" boolean DEFAULT true,
  "SqlWhere" text DEFAULT '', "IsCount" boolean DEFAULT false) RETURNS SETOF nsf_Order LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_Order, "SqlWhere", 'OrderID', "OrderType", "pagesize", "pageindex", "IsCount", 'OrderID') $$;
CREATE FUNCTION nsf_Order_DeleteOrder("OrderID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_OrderDetail WHERE OrderID = "OrderID";
  DELETE FROM nsf_OrderNote WHERE OrderID = "OrderID";
  DELETE FROM nsf_Order WHERE OrderID = "OrderID" $$;
CREATE FUNCTION nsf_Order_UpdateOrderStatus("OrderID" integer, "OrderStatus" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Order SET OrderStatus = "OrderStatus" WHERE OrderID = "OrderID" $$;
CREATE TABLE nsf_OrderDetail (OrderDetailID integer PRIMARY KEY, OrderID integer NOT NULL, ProductID integer NOT NULL, Quantity integer NOT NULL DEFAULT 1,
  UnitCost numeric NOT NULL DEFAULT 0, Discount numeric NOT NULL DEFAULT 0, ProductOptions text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_Order_AddOrderDetail("OrderDetailID" integer, "OrderID" text, "ProductID" text, "Quantity" numeric, "UnitCost" numeric,
  "Discount" numeric, "ProductOptions" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_OrderDetail VALUES ("OrderDetailID", "OrderID"::integer, "ProductID"::integer, "Quantity", "UnitCost", "Discount",
    coalesce("ProductOptions", '')) $$;
CREATE FUNCTION nsf_Order_GetOrderDetailList("OrderID" integer) RETURNS TABLE(OrderDetailID integer, OrderID integer, ProductID integer,
  Quantity integer, UnitCost numeric, Discount numeric, ProductOptions text, ProductName text) LANGUAGE sql AS $$
  SELECT d.*, coalesce(p.ProductName, '') FROM nsf_OrderDetail d LEFT JOIN nsf_Product p ON p.ProductID = d.ProductID
  WHERE d.OrderID = "OrderID" ORDER BY d.OrderDetailID $$;
CREATE TABLE nsf_OrderNote (NoteID integer PRIMARY KEY, OrderID integer NOT NULL, Note text NOT NULL DEFAULT '', OrderStatus integer NOT NULL DEFAULT 0,
  Date timestamp NOT NULL DEFAULT now(), Action integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_Order_AddOrderNote("NoteID" integer, "OrderID" integer, "Note" text, "OrderStatus" integer, "Date" timestamp, "Action" integer)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_OrderNote VALUES ("NoteID", "OrderID", coalesce("Note", ''), "OrderStatus", "Date", "Action") $$;
CREATE FUNCTION nsf_Order_GetOrderNoteList("WhereCondition" text, "OrderByExpression" text) RETURNS SETOF nsf_OrderNote LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_OrderNote, "WhereCondition", "OrderByExpression", false, NULL, 1, false, 'NoteID') $$;

-- Payment methods. IsValid is an integer, as PaymentController's own SQL writes it.
CREATE TABLE nsf_PaymentMethod (PaymentMethodID integer PRIMARY KEY, PaymentGateway integer NOT NULL DEFAULT 0, PaymentMethodName text NOT NULL DEFAULT '',
  MerchantID text NOT NULL DEFAULT '', MerchantKey text NOT NULL DEFAULT '', Currency text NOT NULL DEFAULT '', Button integer NOT NULL DEFAULT 0,
  IsValid integer NOT NULL DEFAULT 1, ItemOrder integer NOT NULL DEFAULT 0, Description text NOT NULL DEFAULT '', Expressions text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_Payment_GetPaymentMethodList("strWhere" text DEFAULT '') RETURNS SETOF nsf_PaymentMethod LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_PaymentMethod, "strWhere", 'ItemOrder', false, NULL, 1, false, 'PaymentMethodID') $$;
CREATE FUNCTION nsf_Payment_GetPaymentMethod("PaymentMethodID" integer DEFAULT NULL, "PaymentGateway" integer DEFAULT NULL)
  RETURNS SETOF nsf_PaymentMethod LANGUAGE sql AS $$
  SELECT * FROM nsf_PaymentMethod WHERE PaymentMethodID = "PaymentMethodID" OR PaymentGateway = "PaymentGateway" ORDER BY IsValid DESC, PaymentMethodID $$;
CREATE FUNCTION nsf_Payment_AddPaymentMethod("PaymentMethodID" integer, "PaymentGateway" integer, "paymentMethodName" text, "MerchantID" text,
  "MerchantKey" text, "Currency" text, "Button" integer, "IsValid" boolean, "Description" text, "Expressions" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_PaymentMethod VALUES ("PaymentMethodID", "PaymentGateway", "paymentMethodName", coalesce("MerchantID", ''), coalesce("MerchantKey", ''),
    coalesce("Currency", ''), "Button", "IsValid"::integer, 0, coalesce("Description", ''), coalesce("Expressions", '')) $$;
CREATE FUNCTION nsf_Payment_UpdatePaymentMethod("PaymentMethodID" integer, "PaymentGateway" integer, "paymentMethodName" text, "MerchantID" text,
  "MerchantKey" text, "Currency" text, "Button" integer, "IsValid" boolean, "Description" text, "Expressions" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_PaymentMethod SET PaymentGateway = "PaymentGateway", PaymentMethodName = "paymentMethodName", MerchantID = coalesce("MerchantID", ''),
    MerchantKey = coalesce("MerchantKey", ''), Currency = coalesce("Currency", ''), Button = "Button", IsValid = "IsValid"::integer,
    Description = coalesce("Description", ''), Expressions = coalesce("Expressions", '') WHERE PaymentMethodID = "PaymentMethodID" $$;

-- Coupons
CREATE TABLE nsf_Coupon (CouponID integer PRIMARY KEY, Coupon text NOT NULL DEFAULT '', Discount numeric NOT NULL DEFAULT 0, CouponType integer NOT NULL DEFAULT 0,
  Amount numeric NOT NULL DEFAULT 0, CategoryID integer NOT NULL DEFAULT 0, ProductID integer NOT NULL DEFAULT 0, Times integer NOT NULL DEFAULT 0,
  TimesUsed integer NOT NULL DEFAULT 0, StartDate date NOT NULL DEFAULT current_date, ExpireDate date NOT NULL DEFAULT current_date,
  Status integer NOT NULL DEFAULT 0, WithSubCat boolean NOT NULL DEFAULT false);
CREATE FUNCTION nsf_Coupon_AddCoupon("CouponID" integer, "Amount" numeric, "CategoryID" integer, "Coupon" text, "CouponType" integer, "Discount" numeric,
  "ExpireDate" date, "ProductID" integer, "StartDate" date, "Status" integer, "Times" integer, "TimesUsed" integer, "WithSubCat" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Coupon VALUES ("CouponID", coalesce("Coupon", ''), "Discount", "CouponType", "Amount", "CategoryID", "ProductID", "Times", "TimesUsed",
    "StartDate", "ExpireDate", "Status", "WithSubCat") $$;
CREATE FUNCTION nsf_Coupon_UpdateCoupon("CouponID" integer, "Amount" numeric, "CategoryID" integer, "Coupon" text, "CouponType" integer, "Discount" numeric,
  "ExpireDate" date, "ProductID" integer, "StartDate" date, "Status" integer, "Times" integer, "TimesUsed" integer, "WithSubCat" boolean)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Coupon SET Coupon = coalesce("Coupon", ''), Discount = "Discount", CouponType = "CouponType", Amount = "Amount", CategoryID = "CategoryID",
    ProductID = "ProductID", Times = "Times", TimesUsed = "TimesUsed", StartDate = "StartDate", ExpireDate = "ExpireDate", Status = "Status",
    WithSubCat = "WithSubCat" WHERE CouponID = "CouponID" $$;
CREATE FUNCTION nsf_Coupon_DeleteCoupon("CouponID" integer) RETURNS void LANGUAGE sql AS $$ DELETE FROM nsf_Coupon WHERE CouponID = "CouponID" $$;
CREATE FUNCTION nsf_Coupon_GetCouponList("CouponID" integer) RETURNS SETOF nsf_Coupon LANGUAGE sql AS $$
  SELECT * FROM nsf_Coupon WHERE CouponID = "CouponID" $$;

-- Shipping: regions, methods (region and payment ids kept as ",3,5,"), fee formulas and their links to regions.
CREATE TABLE nsf_ShippingRegion (ShippingRegionID integer PRIMARY KEY, Name text NOT NULL DEFAULT '', RegionDescription text NOT NULL DEFAULT '',
  IsValid boolean NOT NULL DEFAULT true);
CREATE FUNCTION nsf_Shipping_GetShippingRegionList() RETURNS SETOF nsf_ShippingRegion LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingRegion ORDER BY ShippingRegionID $$;
CREATE FUNCTION nsf_Shipping_GetShippingRegion("ShippingRegionID" integer) RETURNS SETOF nsf_ShippingRegion LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingRegion WHERE ShippingRegionID = "ShippingRegionID" $$;
CREATE FUNCTION nsf_Shipping_AddShippingRegion("ShippingRegionID" integer, "Name" text, "RegionDescription" text, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ShippingRegion VALUES ("ShippingRegionID", "Name", coalesce("RegionDescription", ''), "IsValid") $$;
CREATE FUNCTION nsf_Shipping_UpdateShippingRegion("ShippingRegionID" integer, "Name" text, "RegionDescription" text, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ShippingRegion SET Name = "Name", RegionDescription = coalesce("RegionDescription", ''), IsValid = "IsValid"
  WHERE ShippingRegionID = "ShippingRegionID" $$;
CREATE FUNCTION nsf_Shipping_UpdateShippingRegionQuick("ShippingRegionID" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ShippingRegion SET IsValid = "IsValid" WHERE ShippingRegionID = "ShippingRegionID" $$;
CREATE FUNCTION nsf_Shipping_DeleteShippingRegion("ShippingRegionID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ShippingRegion WHERE ShippingRegionID = "ShippingRegionID" $$;
CREATE TABLE nsf_ShippingMethod (ShippingMethodID integer PRIMARY KEY, ShippingMethodName text NOT NULL DEFAULT '', ShippingRegionIDs text NOT NULL DEFAULT '',
  PaymentMethodIDs text NOT NULL DEFAULT '', ShippingPrice numeric NOT NULL DEFAULT 0, ShippingMethodDescription text NOT NULL DEFAULT '',
  ShippingMethodFeeType integer NOT NULL DEFAULT 0, IsInsurance boolean NOT NULL DEFAULT false, IsValid boolean NOT NULL DEFAULT true,
  ItemOrder integer NOT NULL DEFAULT 0, InsuranceFeeRate numeric NOT NULL DEFAULT 0, MiniInsuranceFee numeric NOT NULL DEFAULT 0,
  ShippingType integer NOT NULL DEFAULT 0);
-- ShippingRegionID, when given, is a region id in percent signs ("%12%"); it must stand whole between the commas of ",3,12,".
CREATE FUNCTION nsf_Shipping_GetShippingMethodList("ShippingRegionID" text DEFAULT NULL) RETURNS SETOF nsf_ShippingMethod LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingMethod WHERE "ShippingRegionID" IS NULL OR ShippingRegionIDs LIKE '%,' || btrim("ShippingRegionID", '%') || ',%' ORDER BY ItemOrder, ShippingMethodID $$;
CREATE FUNCTION nsf_Shipping_GetShippingMethod("ShippingMethodID" integer) RETURNS SETOF nsf_ShippingMethod LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingMethod WHERE ShippingMethodID = "ShippingMethodID" $$;
CREATE FUNCTION nsf_Shipping_AddShippingMethod("ShippingMethodID" integer, "ShippingMethodName" text, "ShippingRegionIDs" text, "PaymentMethodIDs" text,
  "ShippingPrice" numeric, "ShippingMethodDescription" text, "ShippingMethodFeeType" integer, "IsInsurance" boolean, "IsValid" boolean,
  "ItemOrder" integer, "InsuranceFeeRate" numeric, "MiniInsuranceFee" numeric, "ShippingType" integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ShippingMethod VALUES ("ShippingMethodID", "ShippingMethodName", coalesce("ShippingRegionIDs", ''), coalesce("PaymentMethodIDs", ''),
    "ShippingPrice", coalesce("ShippingMethodDescription", ''), "ShippingMethodFeeType", "IsInsurance", "IsValid", "ItemOrder", "InsuranceFeeRate",
    "MiniInsuranceFee", "ShippingType") $$;
CREATE FUNCTION nsf_Shipping_UpdateShippingMethod("ShippingMethodID" integer, "ShippingMethodName" text, "ShippingRegionIDs" text,
  "PaymentMethodIDs" text, "ShippingPrice" numeric, "ShippingMethodDescription" text, "ShippingMethodFeeType" integer, "IsInsurance" boolean,
  "IsValid" boolean, "ItemOrder" integer, "InsuranceFeeRate" numeric, "MiniInsuranceFee" numeric, "ShippingType" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ShippingMethod SET ShippingMethodName = "ShippingMethodName", ShippingRegionIDs = coalesce("ShippingRegionIDs", ''),
    PaymentMethodIDs = coalesce("PaymentMethodIDs", ''), ShippingPrice = "ShippingPrice", ShippingMethodDescription = coalesce("ShippingMethodDescription", ''),
    ShippingMethodFeeType = "ShippingMethodFeeType", IsInsurance = "IsInsurance", IsValid = "IsValid", ItemOrder = "ItemOrder",
    InsuranceFeeRate = "InsuranceFeeRate", MiniInsuranceFee = "MiniInsuranceFee", ShippingType = "ShippingType" WHERE ShippingMethodID = "ShippingMethodID" $$;
CREATE FUNCTION nsf_Shipping_UpdateShippingMethodQuick("ShippingMethodID" integer, "IsValid" boolean, "ItemOrder" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ShippingMethod SET IsValid = "IsValid", ItemOrder = "ItemOrder" WHERE ShippingMethodID = "ShippingMethodID" $$;
CREATE FUNCTION nsf_Shipping_DeleteShippingMethod("ShippingMethodID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ShippingRegionExpressions WHERE ShippingMethodID = "ShippingMethodID";
  DELETE FROM nsf_ShippingMethod WHERE ShippingMethodID = "ShippingMethodID" $$;
CREATE TABLE nsf_ShippingExpressions (ShippingExpressionsID integer PRIMARY KEY, ExpressionsDescription text NOT NULL DEFAULT '',
  Expressions text NOT NULL DEFAULT '', IsValid boolean NOT NULL DEFAULT true);
CREATE FUNCTION nsf_Shipping_GetShippingExpressionsList() RETURNS SETOF nsf_ShippingExpressions LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingExpressions ORDER BY ShippingExpressionsID $$;
CREATE FUNCTION nsf_Shipping_GetShippingExpressions("ShippingExpressionsID" integer) RETURNS SETOF nsf_ShippingExpressions LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingExpressions WHERE ShippingExpressionsID = "ShippingExpressionsID" $$;
CREATE FUNCTION nsf_Shipping_AddShippingExpressions("ShippingExpressionsID" integer, "ExpressionsDescription" text, "Expressions" text, "IsValid" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ShippingExpressions VALUES ("ShippingExpressionsID", coalesce("ExpressionsDescription", ''), coalesce("Expressions", ''), "IsValid") $$;
CREATE FUNCTION nsf_Shipping_UpdateShippingExpressions("ShippingExpressionsID" integer, "ExpressionsDescription" text, "Expressions" text,
  "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ShippingExpressions SET ExpressionsDescription = coalesce("ExpressionsDescription", ''), Expressions = coalesce("Expressions", ''),
    IsValid = "IsValid" WHERE ShippingExpressionsID = "ShippingExpressionsID" $$;
CREATE FUNCTION nsf_Shipping_UpdateShippingExpressionsQuick("ShippingExpressionsID" integer, "IsValid" boolean) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_ShippingExpressions SET IsValid = "IsValid" WHERE ShippingExpressionsID = "ShippingExpressionsID" $$;
CREATE FUNCTION nsf_Shipping_DeleteShippingExpressions("ShippingExpressionsID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ShippingExpressions WHERE ShippingExpressionsID = "ShippingExpressionsID" $$;
CREATE TABLE nsf_ShippingRegionExpressions (ShippingMethodID integer NOT NULL, ShippingRegionID integer NOT NULL, ShippingExpressionsID integer NOT NULL,
  PRIMARY KEY (ShippingMethodID, ShippingRegionID));
CREATE FUNCTION nsf_Shipping_AddShippingRegionExpressions("ShippingMethodID" integer, "ShippingRegionID" integer, "ShippingExpressionsID" integer)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_ShippingRegionExpressions VALUES ("ShippingMethodID", "ShippingRegionID", "ShippingExpressionsID") $$;
CREATE FUNCTION nsf_Shipping_DeleteShippingRegionExpressions("ShippingMethodID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_ShippingRegionExpressions WHERE ShippingMethodID = "ShippingMethodID" $$;
CREATE FUNCTION nsf_Shipping_GetShippingRegionExpressionsList("ShippingMethodID" integer) RETURNS SETOF nsf_ShippingRegionExpressions LANGUAGE sql AS $$
  SELECT * FROM nsf_ShippingRegionExpressions WHERE ShippingMethodID = "ShippingMethodID" ORDER BY ShippingRegionID $$;

-- Special offers: an offer is available while Status = 0, it is valid and today lies within its dates.
CREATE TABLE nsf_SpecialOffer (OfferID integer PRIMARY KEY, Title text NOT NULL DEFAULT '', ConditionType integer NOT NULL DEFAULT 0,
  BonusType integer NOT NULL DEFAULT 0, ShortPromoImage text NOT NULL DEFAULT '', ShortPromoText text NOT NULL DEFAULT '',
  Detailedpromo text NOT NULL DEFAULT '', IsValid boolean NOT NULL DEFAULT true, IsDisplayShortPromo boolean NOT NULL DEFAULT false,
  StartDate date, EndDate date, Status integer NOT NULL DEFAULT 0, CouponID integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_f_GetAvailableOfferID() RETURNS TABLE(OfferID integer) LANGUAGE sql AS $$
  SELECT o.OfferID FROM nsf_SpecialOffer o WHERE o.Status = 0 AND o.IsValid AND coalesce(o.StartDate, current_date) <= current_date
    AND coalesce(o.EndDate, current_date) >= current_date $$;
CREATE FUNCTION nsf_SpecialOffer_GetNSpecialOffer() RETURNS integer LANGUAGE sql AS $$ SELECT count(*)::integer FROM nsf_SpecialOffer $$;
CREATE FUNCTION nsf_SpecialOffer_AddSpecialOffer("OfferID" integer, "Title" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_SpecialOffer (OfferID, Title) VALUES ("OfferID", "Title") $$;
CREATE FUNCTION nsf_SpecialOffer_GetSpecialOffer("OfferID" integer) RETURNS SETOF nsf_SpecialOffer LANGUAGE sql AS $$
  SELECT * FROM nsf_SpecialOffer WHERE OfferID = "OfferID" $$;
CREATE FUNCTION nsf_SpecialOffer_GetSpecialOfferList("WhereString" text DEFAULT '', "Top" integer DEFAULT 0) RETURNS SETOF nsf_SpecialOffer
  LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_SpecialOffer, "WhereString", 'OfferID', false, nullif("Top", 0), 1, false, 'OfferID') $$;
CREATE FUNCTION nsf_SpecialOffer_UpdateSpecialType("OfferID" integer, "ConditionType" integer DEFAULT NULL, "BonusType" integer DEFAULT NULL)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpecialOffer SET ConditionType = coalesce("ConditionType", ConditionType), BonusType = coalesce("BonusType", BonusType)
  WHERE OfferID = "OfferID" $$;
-- Switches the offer between available (0) and unavailable (1).
CREATE FUNCTION nsf_SpecialOffer_UpdateSpecialStatus("OfferID" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpecialOffer SET Status = CASE WHEN Status = 0 THEN 1 ELSE 0 END WHERE OfferID = "OfferID" $$;
CREATE FUNCTION nsf_SpecialOffer_UpdateSpecialOfferPromo("OfferID" integer, "ShortPromoImage" text, "ShortPromoText" text, "DetailedPromo" text)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpecialOffer SET ShortPromoImage = "ShortPromoImage", ShortPromoText = "ShortPromoText", Detailedpromo = "DetailedPromo"
  WHERE OfferID = "OfferID" $$;
-- A date left out keeps its value.
CREATE FUNCTION nsf_SpecialOffer_UpdateSpecialOffer("OfferID" integer, "IsValid" boolean, "Title" text, "IsDisplayShortPromo" boolean,
  "StartDate" date DEFAULT NULL, "EndDate" date DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpecialOffer SET IsValid = "IsValid", Title = "Title", IsDisplayShortPromo = "IsDisplayShortPromo",
    StartDate = coalesce("StartDate", StartDate), EndDate = coalesce("EndDate", EndDate) WHERE OfferID = "OfferID" $$;
CREATE FUNCTION nsf_SpecialOffer_DeleteSpecialOffer("OfferID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_SpecialOfferProducts WHERE OfferID = "OfferID";
  DELETE FROM nsf_SpecialOfferBonusPrice WHERE OfferID = "OfferID";
  DELETE FROM nsf_SpecialOfferAmount WHERE OfferID = "OfferID";
  DELETE FROM nsf_SpecialOffer WHERE OfferID = "OfferID" $$;
CREATE TABLE nsf_SpecialOfferProducts (ID serial PRIMARY KEY, OfferID integer NOT NULL, ProductID integer NOT NULL DEFAULT 0,
  CategoryID integer NOT NULL DEFAULT 0, Type text NOT NULL DEFAULT '', Quantity integer NOT NULL DEFAULT 0, Type2 integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_SpecialOffer_GetSpecialOfferProductsList("OfferID" integer, "Type" text, "Type2" integer)
  RETURNS TABLE(ID integer, OfferID integer, ProductID integer, CategoryID integer, Type text, Quantity integer, Type2 integer, ProductName text,
  CategoryName text) LANGUAGE sql AS $$
  SELECT s.*, coalesce(p.ProductName, ''), coalesce(c.CategoryName, '') FROM nsf_SpecialOfferProducts s
  LEFT JOIN nsf_Product p ON p.ProductID = s.ProductID LEFT JOIN nsf_Category c ON c.CategoryID = s.CategoryID
  WHERE s.OfferID = "OfferID" AND s.Type = "Type" AND s.Type2 = "Type2" ORDER BY s.ID $$;
CREATE FUNCTION nsf_SpecialOffer_AddSpecialOffersProducts("OfferID" integer, "ProductID" integer, "CategoryID" integer, "Type" text,
  "Quantity" integer, "Type2" integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_SpecialOfferProducts (OfferID, ProductID, CategoryID, Type, Quantity, Type2)
  VALUES ("OfferID", "ProductID", "CategoryID", "Type", "Quantity", "Type2") $$;
CREATE FUNCTION nsf_SpecialOffer_UpdateSpecialOfferProducts("OfferID" integer, "ProductID" integer, "CategoryID" integer, "Type" text,
  "Quantity" integer, "Type2" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpecialOfferProducts SET Quantity = "Quantity" WHERE OfferID = "OfferID" AND ProductID = "ProductID" AND CategoryID = "CategoryID"
    AND Type = "Type" AND Type2 = "Type2" $$;
CREATE FUNCTION nsf_SpecialOffer_DeleteSpecialOfferProducts("OfferID" integer, "ProductID" integer, "CategoryID" integer, "Type" text,
  "Type2" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_SpecialOfferProducts WHERE OfferID = "OfferID" AND ProductID = "ProductID" AND CategoryID = "CategoryID"
    AND Type = "Type" AND Type2 = "Type2" $$;
CREATE TABLE nsf_SpecialOfferBonusPrice (OfferID integer NOT NULL, ProductID integer NOT NULL, BounsType integer NOT NULL DEFAULT 0,
  AdjustPrice numeric NOT NULL DEFAULT 0, PRIMARY KEY (OfferID, ProductID));
CREATE FUNCTION nsf_SpecialOffer_GetSpecailOffersBonusPriceList("OfferID" integer) RETURNS TABLE(OfferID integer, ProductID integer,
  BounsType integer, AdjustPrice numeric, ProductName text, Price numeric) LANGUAGE sql AS $$
  SELECT b.*, p.ProductName, p.Price FROM nsf_SpecialOfferBonusPrice b JOIN nsf_Product p ON p.ProductID = b.ProductID
  WHERE b.OfferID = "OfferID" ORDER BY b.ProductID $$;
CREATE FUNCTION nsf_SpecialOffer_AddSpecailOffersBonusPrice("OfferID" integer, "ProductID" integer, "BounsType" integer, "AdjustPrice" numeric)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_SpecialOfferBonusPrice VALUES ("OfferID", "ProductID", "BounsType", "AdjustPrice") $$;
CREATE FUNCTION nsf_SpecialOffer_UpdateSpecailOffersBonusPrice("OfferID" integer, "ProductID" integer, "BounsType" integer, "AdjustPrice" numeric)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_SpecialOfferBonusPrice SET BounsType = "BounsType", AdjustPrice = "AdjustPrice" WHERE OfferID = "OfferID" AND ProductID = "ProductID" $$;
CREATE FUNCTION nsf_SpecialOffer_DeleteSpecailOffersBonusPrice("OfferID" integer, "ProductID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_SpecialOfferBonusPrice WHERE OfferID = "OfferID" AND ProductID = "ProductID" $$;
-- The order amount band of an offer: one row for each offer, Type and Type2; saving again replaces it.
CREATE TABLE nsf_SpecialOfferAmount (OfferID integer NOT NULL, MinAmount numeric NOT NULL DEFAULT 0, MaxAomount numeric NOT NULL DEFAULT 0,
  DisCountType integer NOT NULL DEFAULT 0, DiscountExceed numeric NOT NULL DEFAULT 0, Type text NOT NULL DEFAULT '', Type2 integer NOT NULL DEFAULT 0,
  PRIMARY KEY (OfferID, Type, Type2));
CREATE FUNCTION nsf_SpecialOffer_AddSpecialOffersAmount("OfferID" integer, "MinAmount" money, "MaxAomount" numeric, "DisCountType" integer,
  "DiscountExceed" numeric, "Type" text, "Type2" integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_SpecialOfferAmount VALUES ("OfferID", "MinAmount"::numeric, "MaxAomount", "DisCountType", "DiscountExceed", "Type", "Type2")
  ON CONFLICT (OfferID, Type, Type2) DO UPDATE SET MinAmount = EXCLUDED.MinAmount, MaxAomount = EXCLUDED.MaxAomount,
    DisCountType = EXCLUDED.DisCountType, DiscountExceed = EXCLUDED.DiscountExceed $$;
CREATE FUNCTION nsf_SpecialOffer_GetSpecialOffersAmount("OfferID" integer, "Type" text, "Type2" integer) RETURNS SETOF nsf_SpecialOfferAmount
  LANGUAGE sql AS $$
  SELECT * FROM nsf_SpecialOfferAmount WHERE OfferID = "OfferID" AND Type = "Type" AND Type2 = "Type2" $$;
-- Available offers whose amount band holds MiniAmount.
CREATE FUNCTION nsf_SpecialOffer_GetAvailableSpecialOfferAmountList("MiniAmount" numeric) RETURNS TABLE(OfferID integer) LANGUAGE sql AS $$
  SELECT DISTINCT a.OfferID FROM nsf_SpecialOfferAmount a JOIN nsf_f_GetAvailableOfferID() o ON o.OfferID = a.OfferID
  WHERE "MiniAmount" BETWEEN a.MinAmount AND a.MaxAomount ORDER BY a.OfferID $$;
-- Available offers that name the category or the product.
CREATE FUNCTION nsf_SpecialOffer_GetAvailableSpecialOfferProdutsList("CategoryID" integer DEFAULT NULL, "ProductID" integer DEFAULT NULL)
  RETURNS TABLE(OfferID integer) LANGUAGE sql AS $$
  SELECT DISTINCT s.OfferID FROM nsf_SpecialOfferProducts s JOIN nsf_f_GetAvailableOfferID() o ON o.OfferID = s.OfferID
  WHERE s.CategoryID = "CategoryID" OR s.ProductID = "ProductID" ORDER BY s.OfferID $$;

-- Addresses: a user's address book with one default address.
CREATE TABLE nsf_Address (AddressID integer PRIMARY KEY, UserName text NOT NULL DEFAULT '', FirstName text NOT NULL DEFAULT '', LastName text NOT NULL DEFAULT '',
  Address1 text NOT NULL DEFAULT '', Address2 text NOT NULL DEFAULT '', Area text NOT NULL DEFAULT '', AreaID text NOT NULL DEFAULT '',
  City text NOT NULL DEFAULT '', Province text NOT NULL DEFAULT '', Zip text NOT NULL DEFAULT '', Country text NOT NULL DEFAULT '',
  Phone text NOT NULL DEFAULT '', MobilePhone text NOT NULL DEFAULT '', IsDefault boolean NOT NULL DEFAULT false);
CREATE FUNCTION nsf_Address_GetAddressList("UserName" text) RETURNS SETOF nsf_Address LANGUAGE sql AS $$
  SELECT * FROM nsf_Address WHERE UserName = "UserName" ORDER BY IsDefault DESC, AddressID $$;
CREATE FUNCTION nsf_Address_GetAddress("AddressID" integer) RETURNS SETOF nsf_Address LANGUAGE sql AS $$
  SELECT * FROM nsf_Address WHERE AddressID = "AddressID" $$;
CREATE FUNCTION nsf_Address_AddAddress("AddressID" integer, "UserName" text, "FirstName" text, "LastName" text, "Address1" text, "Address2" text,
  "Area" text, "AreaID" text, "City" text, "Province" text, "Zip" text, "Country" text, "Phone" text, "MobilePhone" text, "IsDefault" boolean)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Address VALUES ("AddressID", "UserName", coalesce("FirstName", ''), coalesce("LastName", ''), coalesce("Address1", ''),
    coalesce("Address2", ''), coalesce("Area", ''), coalesce("AreaID", ''), coalesce("City", ''), coalesce("Province", ''), coalesce("Zip", ''),
    coalesce("Country", ''), coalesce("Phone", ''), coalesce("MobilePhone", ''), "IsDefault") $$;
CREATE FUNCTION nsf_Address_UpdateAddress("AddressID" integer, "FirstName" text, "LastName" text, "Address1" text, "Address2" text, "Area" text,
  "AreaID" text, "City" text, "Province" text, "Zip" text, "Country" text, "Phone" text, "MobilePhone" text, "IsDefault" boolean)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Address SET FirstName = coalesce("FirstName", ''), LastName = coalesce("LastName", ''), Address1 = coalesce("Address1", ''),
    Address2 = coalesce("Address2", ''), Area = coalesce("Area", ''), AreaID = coalesce("AreaID", ''), City = coalesce("City", ''),
    Province = coalesce("Province", ''), Zip = coalesce("Zip", ''), Country = coalesce("Country", ''), Phone = coalesce("Phone", ''),
    MobilePhone = coalesce("MobilePhone", ''), IsDefault = "IsDefault" WHERE AddressID = "AddressID" $$;
CREATE FUNCTION nsf_Address_DeleteAddress("AddressID" integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM nsf_Address WHERE AddressID = "AddressID" $$;
CREATE FUNCTION nsf_Address_SetDefaultAddress("AddressID" integer, "UserName" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Address SET IsDefault = (AddressID = "AddressID") WHERE UserName = "UserName" $$;
-- Areas, read by AreaController's own SQL; father holds the id of the province or city above.
CREATE TABLE nsf_province (ProvinceID text PRIMARY KEY, Province text NOT NULL DEFAULT '');
CREATE TABLE nsf_city (CityID text PRIMARY KEY, City text NOT NULL DEFAULT '', father text NOT NULL DEFAULT '');
CREATE TABLE nsf_Area (AreaID text PRIMARY KEY, Area text NOT NULL DEFAULT '', father text NOT NULL DEFAULT '');

-- Users (UserType 1 is an administrator).
CREATE TABLE nsf_User (UserID serial PRIMARY KEY, UserName text NOT NULL UNIQUE, UserType integer NOT NULL DEFAULT 0, Title text NOT NULL DEFAULT '',
  ShipName text NOT NULL DEFAULT '', ShipCountry text NOT NULL DEFAULT '', ShipState text NOT NULL DEFAULT '', ShipCity text NOT NULL DEFAULT '',
  ShipAddress text NOT NULL DEFAULT '', ShipPostalcode text NOT NULL DEFAULT '', ShipPhone text NOT NULL DEFAULT '', BillingName text NOT NULL DEFAULT '',
  BillingCountry text NOT NULL DEFAULT '', BillingState text NOT NULL DEFAULT '', BillingCity text NOT NULL DEFAULT '',
  BillingAddress text NOT NULL DEFAULT '', BillingPostalCode text NOT NULL DEFAULT '', BillingPhone text NOT NULL DEFAULT '',
  Email text NOT NULL DEFAULT '', QQ text NOT NULL DEFAULT '', MSN text NOT NULL DEFAULT '', MobilePhone text NOT NULL DEFAULT '');
-- The new UserID comes back in the column userid, which fills the output parameter.
CREATE FUNCTION nsf_User_AddUser("usertype" integer, "username" text, "title" text, "shipname" text, "shipcounTry" text, "shipstate" text,
  "shipcity" text, "shipaddress" text, "shippostalcode" text, "shipphone" text, "billingname" text, "billingcounTry" text, "billingstate" text,
  "billingcity" text, "billingaddress" text, "billingpostalcode" text, "billingphone" text, "email" text, "qq" text, "msn" text, "mobilephone" text)
  RETURNS TABLE(userid integer) LANGUAGE sql AS $$
  INSERT INTO nsf_User (UserType, UserName, Title, ShipName, ShipCountry, ShipState, ShipCity, ShipAddress, ShipPostalcode, ShipPhone, BillingName,
    BillingCountry, BillingState, BillingCity, BillingAddress, BillingPostalCode, BillingPhone, Email, QQ, MSN, MobilePhone)
  VALUES ($1, $2, coalesce($3, ''), coalesce($4, ''), coalesce($5, ''), coalesce($6, ''), coalesce($7, ''), coalesce($8, ''), coalesce($9, ''),
    coalesce($10, ''), coalesce($11, ''), coalesce($12, ''), coalesce($13, ''), coalesce($14, ''), coalesce($15, ''), coalesce($16, ''),
    coalesce($17, ''), coalesce($18, ''), coalesce($19, ''), coalesce($20, ''), coalesce($21, '')) RETURNING nsf_User.UserID $$;
CREATE FUNCTION nsf_User_UpdateUser("UserName" text, "UserType" text, "Title" text, "ShipName" text, "ShipCountry" text, "ShipState" text,
  "ShipCity" text, "ShipAddress" text, "ShipPostalcode" text, "ShipPhone" text, "BillingName" text, "BillingCountry" text, "BillingState" text,
  "BillingCity" text, "BillingAddress" text, "BillingPostalCode" text, "BillingPhone" text, "Email" text, "QQ" text, "MSN" text, "MobilePhone" text)
  RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_User SET UserType = "UserType"::integer, Title = coalesce("Title", ''), ShipName = coalesce("ShipName", ''),
    ShipCountry = coalesce("ShipCountry", ''), ShipState = coalesce("ShipState", ''), ShipCity = coalesce("ShipCity", ''),
    ShipAddress = coalesce("ShipAddress", ''), ShipPostalcode = coalesce("ShipPostalcode", ''), ShipPhone = coalesce("ShipPhone", ''),
    BillingName = coalesce("BillingName", ''), BillingCountry = coalesce("BillingCountry", ''), BillingState = coalesce("BillingState", ''),
    BillingCity = coalesce("BillingCity", ''), BillingAddress = coalesce("BillingAddress", ''), BillingPostalCode = coalesce("BillingPostalCode", ''),
    BillingPhone = coalesce("BillingPhone", ''), Email = coalesce("Email", ''), QQ = coalesce("QQ", ''), MSN = coalesce("MSN", ''),
    MobilePhone = coalesce("MobilePhone", '') WHERE UserName = "UserName" $$;
CREATE FUNCTION nsf_User_DeleteUser("UserId" integer) RETURNS void LANGUAGE sql AS $$ DELETE FROM nsf_User WHERE UserID = "UserId" $$;
CREATE FUNCTION nsf_User_GetUser("UserID" integer) RETURNS SETOF nsf_User LANGUAGE sql AS $$ SELECT * FROM nsf_User WHERE UserID = "UserID" $$;
CREATE FUNCTION nsf_User_GetUserName("UserID" integer) RETURNS SETOF text LANGUAGE sql AS $$ SELECT UserName FROM nsf_User WHERE UserID = "UserID" $$;
CREATE FUNCTION nsf_User_GetUserByUserName("Username" text) RETURNS SETOF nsf_User LANGUAGE sql AS $$
  SELECT * FROM nsf_User WHERE UserName = "Username" $$;
CREATE FUNCTION nsf_User_GetAdmin() RETURNS SETOF nsf_User LANGUAGE sql AS $$ SELECT * FROM nsf_User WHERE UserType = 1 ORDER BY UserID $$;
CREATE FUNCTION nsf_User_GetUserListByPage("pagesize" integer, "pageindex" integer, "OrderType" boolean, "SqlWhere" text DEFAULT '')
  RETURNS SETOF nsf_User LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_User, "SqlWhere", 'UserID', "OrderType", "pagesize", "pageindex", false, 'UserID') $$;

-- Want-buy requests (拍购, 代购) with their own order status.
CREATE TABLE nsf_WantBuy (WantBuyID integer PRIMARY KEY, ProductName text NOT NULL DEFAULT '', URL text NOT NULL DEFAULT '', Feature text NOT NULL DEFAULT '',
  Comment text NOT NULL DEFAULT '', Type integer NOT NULL DEFAULT 0, UserName text NOT NULL DEFAULT '', WantBuyNumber text NOT NULL DEFAULT '',
  OrderStatus integer NOT NULL DEFAULT 0, UpdateDate timestamp NOT NULL DEFAULT now(), AddressID integer NOT NULL DEFAULT 0);
CREATE FUNCTION nsf_WantBuy_AddWantBuy("WantBuyID" integer, "ProductName" text, "URL" text, "Feature" text, "Comment" text, "Type" integer,
  "UserName" text, "WantBuyNumber" text, "OrderStatus" integer, "AddressID" integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_WantBuy VALUES ("WantBuyID", "ProductName", coalesce("URL", ''), coalesce("Feature", ''), coalesce("Comment", ''), "Type", "UserName",
    "WantBuyNumber", "OrderStatus", now(), "AddressID") $$;
CREATE FUNCTION nsf_WantBuy_UpdateWantBuy("WantBuyID" integer, "ProductName" text, "URL" text, "Feature" text, "Comment" text, "Type" integer,
  "AddressID" integer) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_WantBuy SET ProductName = "ProductName", URL = coalesce("URL", ''), Feature = coalesce("Feature", ''), Comment = coalesce("Comment", ''),
    Type = "Type", AddressID = "AddressID", UpdateDate = now() WHERE WantBuyID = "WantBuyID" $$;
CREATE FUNCTION nsf_WantBuy_UpdateOrderStatus("WantBuyID" double precision, "OrderStatus" double precision) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_WantBuy SET OrderStatus = "OrderStatus"::integer, UpdateDate = now() WHERE WantBuyID = "WantBuyID"::integer $$;
CREATE FUNCTION nsf_WantBuy_DeleteWantBuy("wantBuyID" integer) RETURNS void LANGUAGE sql AS $$ DELETE FROM nsf_WantBuy WHERE WantBuyID = "wantBuyID" $$;
CREATE FUNCTION nsf_WantBuy_GetWantBuy("wantBuyID" integer) RETURNS SETOF nsf_WantBuy LANGUAGE sql AS $$
  SELECT * FROM nsf_WantBuy WHERE WantBuyID = "wantBuyID" $$;
CREATE FUNCTION nsf_WantBuy_GetWantBuyList("pagesize" integer DEFAULT 0, "pageindex" integer DEFAULT 1, "OrderType" boolean DEFAULT true,
  "SqlWhere" text DEFAULT '', "IsCount" boolean DEFAULT false) RETURNS SETOF nsf_WantBuy LANGUAGE sql AS $$
  SELECT * FROM nsf_f_GetPage(NULL::nsf_WantBuy, "SqlWhere", 'WantBuyID', "OrderType", "pagesize", "pageindex", "IsCount", 'WantBuyID') $$;

-- Tracking of what visitors do (BehaviorID 2 is viewing a product). TrackerCookie is set by SynchTrackingCookie.
CREATE TABLE nsf_Tracker (TrackingID integer PRIMARY KEY, UserName text NOT NULL DEFAULT '', AdID integer NOT NULL DEFAULT 0, PromoID integer NOT NULL DEFAULT 0,
  ProductID text NOT NULL DEFAULT '', CategoryID integer NOT NULL DEFAULT 0, PageURL text NOT NULL DEFAULT '', BehaviorID integer NOT NULL DEFAULT 0,
  SearchString text NOT NULL DEFAULT '', SessionID text NOT NULL DEFAULT '', CreatedOn timestamp NOT NULL DEFAULT clock_timestamp(),
  TrackerCookie text NOT NULL DEFAULT '');
CREATE FUNCTION nsf_Tracker_AddTracker("TrackingID" integer, "UserName" text, "AdID" integer, "PromoID" integer, "ProductID" text, "CategoryID" integer,
  "PageURL" text, "BehaviorID" integer, "SearchString" text, "SessionID" text) RETURNS void LANGUAGE sql AS $$
  INSERT INTO nsf_Tracker (TrackingID, UserName, AdID, PromoID, ProductID, CategoryID, PageURL, BehaviorID, SearchString, SessionID)
  VALUES ("TrackingID", coalesce("UserName", ''), "AdID", "PromoID", coalesce("ProductID", ''), "CategoryID", coalesce("PageURL", ''), "BehaviorID",
    coalesce("SearchString", ''), coalesce("SessionID", '')) $$;
CREATE FUNCTION NSF_Tracker_GetByBehaviorID("behaviorID" integer) RETURNS SETOF nsf_Tracker LANGUAGE sql AS $$
  SELECT * FROM nsf_Tracker WHERE BehaviorID = "behaviorID" ORDER BY TrackingID $$;
CREATE FUNCTION NSF_Tracker_GetByProductAndBehavior("behaviorID" integer, "sku" text) RETURNS SETOF nsf_Tracker LANGUAGE sql AS $$
  SELECT * FROM nsf_Tracker WHERE BehaviorID = "behaviorID" AND ProductID = "sku" ORDER BY TrackingID $$;
CREATE FUNCTION NSF_Tracker_SynchTrackingCookie("userName" text, "trackerCookie" text) RETURNS void LANGUAGE sql AS $$
  UPDATE nsf_Tracker SET TrackerCookie = "trackerCookie" WHERE UserName = "userName" AND TrackerCookie = '' $$;
-- The products the user viewed, the latest first.
CREATE FUNCTION NSF_Tracker_GetRecentlyViewedProducts("username" text) RETURNS TABLE(ProductID text, ProductName text, ViewedOn timestamp)
  LANGUAGE sql AS $$
  SELECT t.ProductID, coalesce(max(p.ProductName), ''), max(t.CreatedOn) FROM nsf_Tracker t
  LEFT JOIN nsf_Product p ON p.ProductID::text = t.ProductID WHERE t.UserName = $1 AND t.BehaviorID = 2 AND t.ProductID <> ''
  GROUP BY t.ProductID ORDER BY max(t.CreatedOn) DESC, max(t.TrackingID) DESC $$;
