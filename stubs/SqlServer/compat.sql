-- Stand-in for SQL Server: the built-ins of SQL Server that LandaRia's SQL calls, defined on PostgreSQL.
-- Loaded before src/LandaRia.sql.
CREATE EXTENSION IF NOT EXISTS pgcrypto;

-- dbo.name calls reach the functions of this schema.
CREATE SCHEMA dbo;

-- ENCRYPTBYPASSPHRASE: salted anew on every call, the key one hash of the passphrase, as in SQL Server.
CREATE FUNCTION ENCRYPTBYPASSPHRASE(PassPhrase text, ClearText text) RETURNS bytea
    LANGUAGE sql AS $$ SELECT pgp_sym_encrypt(ClearText, PassPhrase, 's2k-mode=1') $$;

-- DECRYPTBYPASSPHRASE: the clear text, or NULL when the passphrase is wrong.
CREATE FUNCTION DECRYPTBYPASSPHRASE(PassPhrase text, CipherText bytea) RETURNS varchar
    LANGUAGE plpgsql AS $$
BEGIN
    RETURN pgp_sym_decrypt(CipherText, PassPhrase);
EXCEPTION WHEN OTHERS THEN
    RETURN NULL;
END $$;

-- varchar = int: SQL Server converts the varchar to int.
CREATE FUNCTION VarcharEqualsInt(varchar, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE AS $$ SELECT $1::integer = $2 $$;
CREATE OPERATOR = (LEFTARG = varchar, RIGHTARG = integer, FUNCTION = VarcharEqualsInt);
