-- The Estoque database for MariaDB: the table Produtos and the stored procedure ProdutosCategoria.
CREATE DATABASE IF NOT EXISTS Estoque;
USE Estoque;

DROP TABLE IF EXISTS Produtos;
CREATE TABLE Produtos (
    codigoProduto INT NOT NULL PRIMARY KEY,
    nomeProduto VARCHAR(50) NOT NULL,
    precoUnitario DECIMAL(10, 2) NULL,
    codigoCategoria INT NOT NULL
);

INSERT INTO Produtos (codigoProduto, nomeProduto, precoUnitario, codigoCategoria) VALUES
    (1, 'Caneta', 2.50, 1),
    (2, 'Caderno', 12.90, 2),
    (3, 'Teclado', 89.90, 3),
    (4, 'Mouse', NULL, 3),
    (5, 'Monitor', 799.00, 3),
    (6, 'Borracha', 1.20, 1);

DROP PROCEDURE IF EXISTS ProdutosCategoria;
CREATE PROCEDURE ProdutosCategoria(codigoCategoria INT)
    SELECT p.codigoProduto, p.nomeProduto, p.precoUnitario, p.codigoCategoria
    FROM Produtos p
    WHERE p.codigoCategoria = codigoCategoria
    ORDER BY p.codigoProduto;
