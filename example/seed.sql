-- Sample data of the example host: two branches, three customers (two with addresses), one
-- stored nominee with an address, the product menus of the insurance screen, the approval
-- levels of the menus and the list queries.
INSERT INTO SAM_tBrMst (BrId, BrName) VALUES ('001', 'Main Branch'), ('002', 'City Branch');
INSERT INTO CIF_tCusMst (BrID, CusID, CusName) VALUES
    ('001', 'C001', 'Asha Rao'), ('001', 'C002', 'Ravi Kumar'), ('001', 'C003', 'Meena Iyer');
INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDRESS1, ADDRESS2, CITY, PINCODE) VALUES
    ('CUS', 'C001', '1', '12 Lake Road', 'Indiranagar', 'Bengaluru', '560038'),
    ('CUS', 'C002', '1', '4 Hill Street', 'T Nagar', 'Chennai', '600017'),
    ('NOM', '1', '1', '7 Temple Road', 'Jayanagar', 'Bengaluru', '560041');
INSERT INTO DEP_tApplntNomneeDetl (NominID, BrId_SAM_tBrMst, Title, Initial, ApplnLName) VALUES ('1', '001', 'Mrs', 'S', 'Sita Rao');
-- Nominee numbers go on from the stored nominee.
INSERT INTO FRW_tSeq (Purpose, BrID, LastValue) VALUES ('NOM', '', 1);
INSERT INTO INS_tPrdMnu (MnuID, PrdID, PrdName) VALUES ('INS01', 'P01', 'Life Cover'), ('INS02', 'P02', 'Health Cover');
-- AGT01 and INS01 need no approval, AGT02 one level, INS02 two levels.
INSERT INTO FRW_tApprvLvl (MnuID, Levels) VALUES ('AGT01', 0), ('AGT02', 1), ('INS01', 0), ('INS02', 2);
INSERT INTO SAM_tListQry (Purpose, QryText) VALUES
    ('BRANCH', 'SELECT BrId, BrName FROM SAM_tBrMst ORDER BY BrId'),
    ('PRODUCT', 'SELECT PrdID, PrdName FROM INS_tPrdMnu WHERE MnuID = @p_MnuID ORDER BY PrdID');
