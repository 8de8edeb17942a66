-- Stand-in for the HR database: its view view_photomember, with sample people for a try.
Create Table view_photomember (EMAIL nvarchar(100), SUBDEPTNUM nvarchar(10), CN nvarchar(50));
Insert Into view_photomember Values ('alice@agency.example', '1001', 'Alice Chen');
Insert Into view_photomember Values ('bob@agency.example', '2002', 'Bob Lin');
Insert Into view_photomember Values ('carol@agency.example', '3003', 'Carol Wu');
