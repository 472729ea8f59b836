-- The head office stand-in's store: the tables it serves and keeps, and a few rows to start with.
-- Every table has isDeleteSync ('1' for a row the head office deleted) and lastUpdatedStamp,
-- which the stand-in sets on every insert and change.
CREATE TABLE product (productId TEXT PRIMARY KEY, productName TEXT, price TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);
CREATE TABLE productCategory (productCategoryId TEXT PRIMARY KEY, categoryName TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);
CREATE TABLE goodIdentification (idValue TEXT PRIMARY KEY, productId TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);
CREATE TABLE member (partyId TEXT PRIMARY KEY, memberName TEXT, telephone TEXT, isSync TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);
CREATE TABLE productPromo (productPromoId TEXT PRIMARY KEY, promoName TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);
CREATE TABLE productPromoCpDetail (productPromoId TEXT, productId TEXT, promoPrice TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT, PRIMARY KEY (productPromoId, productId));
CREATE TABLE saleOrder (orderId TEXT PRIMARY KEY, productStoreId TEXT, grandTotal TEXT, createdStamp TEXT, isSync TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);
CREATE TABLE saleOrderItem (orderId TEXT, seqId TEXT, productId TEXT, quantity TEXT, createdStamp TEXT, isSync TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT, PRIMARY KEY (orderId, seqId));
CREATE TABLE inventoryItem (productId TEXT PRIMARY KEY, quantityOnHand TEXT, isDeleteSync TEXT DEFAULT '0', lastUpdatedStamp TEXT);

INSERT INTO product (productId, productName, price) VALUES ('P001', 'Green tea 500ml', '3.50'), ('P002', 'Rice 5kg', '29.90'), ('P003', 'Soy sauce', '8.00');
INSERT INTO productCategory (productCategoryId, categoryName) VALUES ('DRINK', 'Drinks'), ('FOOD', 'Food');
INSERT INTO goodIdentification (idValue, productId) VALUES ('6901234567890', 'P001'), ('6901234567891', 'P002'), ('6901234567892', 'P003');
INSERT INTO member (partyId, memberName, telephone, isSync) VALUES ('M001', 'Li Lei', '13800000001', '1');
INSERT INTO productPromo (productPromoId, promoName) VALUES ('PR01', 'Tea week');
INSERT INTO productPromoCpDetail (productPromoId, productId, promoPrice) VALUES ('PR01', 'P001', '2.90');
