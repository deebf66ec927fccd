-- MariaDB schema of the licensing server: only the tables and columns the queries use.
-- Table names as AutoprovConsts.dbTables gives them through HelpersAutoprov.DB.GetTableName.

-- == HelpersAutoprov / Queries2 / AutoprovConsts ==

-- == AutoprovLibs / AutoprovSharedLibs ==

-- == HelpersObnorelPublic ==
