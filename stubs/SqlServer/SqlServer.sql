-- Stand-in for SQL Server: what SQL Server has built in and the library's SQL uses, as
-- PostgreSQL objects.
CREATE EXTENSION IF NOT EXISTS pgcrypto;

CREATE SCHEMA IF NOT EXISTS dbo;

-- Encryption with a pass phrase; decryption of NULL, or with a wrong pass phrase, gives NULL.
CREATE FUNCTION ENCRYPTBYPASSPHRASE(PassPhrase text, Clear text) RETURNS bytea
LANGUAGE sql AS $$ SELECT pgp_sym_encrypt(Clear, PassPhrase, 'cipher-algo=aes256, s2k-mode=1') $$;

CREATE FUNCTION DECRYPTBYPASSPHRASE(PassPhrase text, Data bytea) RETURNS text
LANGUAGE plpgsql IMMUTABLE STRICT AS $$
BEGIN
	RETURN pgp_sym_decrypt(Data, PassPhrase);
EXCEPTION WHEN OTHERS THEN
	RETURN NULL;
END $$;

-- The implicit comparison of a character string with an integer
CREATE FUNCTION dbo.TextEqualsInt(text, integer) RETURNS boolean
LANGUAGE sql IMMUTABLE AS $$ SELECT $1::integer = $2 $$;

CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = dbo.TextEqualsInt);
