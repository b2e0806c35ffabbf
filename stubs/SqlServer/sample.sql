-- Sample data for the SQL Server stand-in: one pending invoice and one pending return.
INSERT INTO SAFACT (NumeroD, TipoFac, CodEsta, CodUsua, CodClie, CodVend, CodUbic, Descrip, Direc1, Direc2, Telef, ID3,
                    FechaE, FechaV, Monto, MtoTax, MtoTotal, CancelT, Credito, Descto1, OrdenC, Notas1, NroUnicoTrans)
VALUES ('A0000101', 'A', 'CAJA01', 'USR001', 'C001', 'VEND001', 'DEP001', 'COMERCIAL EL SOL, C.A.', 'AV. PRINCIPAL 12',
        'CARACAS', '0212-5551234', 'J-30123456-7', '2026-12-01 09:30:00', '2026-12-31 00:00:00',
        300, 40.8, 325.8, 325.8, 0, 15, 'OC-77', 'ENTREGAR EN LA TIENDA DEL CENTRO', '12345');
INSERT INTO SAITEMFAC (NumeroD, TipoFac, CodItem, Descrip1, Cantidad, Precio, EsExento, EsServ, NroLineaC) VALUES
    ('A0000101', 'A', 'P001', 'TORNILLO 1/4', 10, 15, 0, 0, 0),
    ('A0000101', 'A', 'S001', 'INSTALACION', 1, 100, 0, 1, 0),
    ('A0000101', 'A', 'P002', 'HARINA', 2, 25, 1, 0, 0);
INSERT INTO SATAXPRD (CodProd, Monto) VALUES ('P001', 16);
INSERT INTO SATAXSRV (CodServ, Monto) VALUES ('S001', 8);
INSERT INTO SAACXC (TipoCxc, NumeroD) VALUES ('10', 'A0000101');

INSERT INTO SAFACT (NumeroD, TipoFac, CodEsta, CodUsua, CodClie, CodVend, CodUbic, Descrip, ID3,
                    FechaE, FechaV, Monto, MtoTax, MtoTotal, CancelT, NumeroR, NroUnicoTrans)
VALUES ('B0000007', 'B', 'CAJA01', 'USR001', 'C001', 'VEND001', 'DEP001', 'COMERCIAL EL SOL, C.A.', 'J-30123456-7',
        '2026-12-02 11:00:00', '2026-12-02 11:00:00', 150, 24, 174, 174, 'A0000101', '23456');
INSERT INTO SAITEMFAC (NumeroD, TipoFac, CodItem, Descrip1, Cantidad, Precio, EsExento, EsServ, NroLineaC) VALUES
    ('B0000007', 'B', 'P001', 'TORNILLO 1/4', 10, 15, 0, 0, 0);
