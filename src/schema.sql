-- Tables of the SIM database that the program and the integration stand-in (stubs/) use.
CREATE TABLE licensed (id serial PRIMARY KEY, name text, cnpj text, token text);
CREATE TABLE licensed_filiais (licensed_id integer, codigo_filial text, cnpj text);
CREATE TABLE product (id serial PRIMARY KEY, ean text);
CREATE TABLE sim_cfop_de_para_dev (cfop_de text, cfop_para text);
CREATE TABLE chaves_xml (id serial PRIMARY KEY, licensed_id integer, chave text UNIQUE, data_importado date, nome_arquivo text,
    data_emissao date, xml text, importado boolean, devolucao boolean);
CREATE TABLE client (id serial PRIMARY KEY, inscription text, integrationid text, corporatename text, street text, neighborhood text,
    city text, state text, phone text, validated boolean, classification_id integer);
CREATE TABLE invoice (id serial PRIMARY KEY, licensed_id integer, integrationid text, eletronickey text, clientinscriptiononclient text,
    carrierinscriptiononclient text, date timestamp, outgoingdate timestamp, complementarinfo text, additionalinfo text, model text,
    ciffob text, number text, serie text, filialcode text, freightvalue numeric, paymentconditionnameonclient text,
    validated boolean, forceorderautocreation boolean);
CREATE TABLE invoice_item (id serial PRIMARY KEY, invoice_id integer, integrationid text, clientsystemid text, cfopcode text,
    producteanonclient text, amount numeric, unitvalue numeric, discount numeric, icms numeric, icmss numeric, ipi numeric,
    pis numeric, cofins numeric, suframavalue numeric);
CREATE TABLE invoice_validation (id serial PRIMARY KEY, invoice_id integer, validated boolean);
CREATE TABLE orders (id serial PRIMARY KEY, licensed_id integer, clientinscriptiononclient text);
CREATE TABLE order_item (id serial PRIMARY KEY, order_id integer, producteanonclient text, amount numeric);
CREATE TABLE invoice_orders (invoice_id integer, orders_id integer);
CREATE TABLE invoice_item_order_item (invoice_item_id integer, orderitems_id integer);
