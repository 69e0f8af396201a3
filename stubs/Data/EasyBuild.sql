-- The SQL Server stand-in's own rows of EasyBuild: the dispatch-service stand-in's jobs, external.
INSERT INTO Job (Job_No, ClientCompanyID, JobSource) VALUES ('NTX1001', 314, 1)
GO
INSERT INTO Job (Job_No, ClientCompanyID, JobSource) VALUES ('NTX1002', 314, 1)
GO
INSERT INTO Job (Job_No, ClientCompanyID, JobSource) VALUES ('EB2001', 120, NULL)
GO
