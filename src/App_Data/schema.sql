-- The budget service's tables, and the stored procedures and functions WebService.vb calls, named and with
-- parameters as it binds them; PostgreSQL stands in for the Oracle server, so they are written in PL/pgSQL.

create table familia (
    nome_familia text primary key,
    seg_nome_familia text,
    numero_membros integer,
    password text
);

create table utilizador_bda (
    username text primary key,
    nome_familia text not null references familia,
    nome text,
    morada text,
    localidade text,
    codigo_postal text,
    telefone integer,
    email text,
    permisoes text,
    password text
);

create table receitas (
    id_receitas serial primary key,
    data date not null default current_date,
    montante integer not null,
    descricao text,
    nome_familia text not null references familia
);

create table local_despesa (
    id_local_despesa serial primary key,
    nome_local text,
    morada text,
    codigo_postal text,
    coordenadas_gps text,
    descricao text
);

create table tipo_despesa (
    id_tipo_despesa serial primary key,
    descricao text
);

create table despesas (
    id_gastos serial primary key,
    data date not null default current_date,
    id_local_despesa integer references local_despesa,
    id_tipo_despesa integer references tipo_despesa,
    username text not null references utilizador_bda,
    montante integer not null,
    descricao text,
    estado text
);

create table contactos (
    idcontacto integer primary key,
    nomecontacto text,
    contacto text,
    idtipocontacto integer
);

create table utilizadores (
    idutilizador integer primary key,
    nome text,
    password text
);

-- Users and families

create function p_novo_utilizador(pi_username text, pi_nome_familia text, pi_nome text, pi_morada text, pi_localidade text,
        pi_codigo_postal text, pi_telefone integer, pi_email text, pi_permisoes text, pi_password text) returns void language plpgsql as $$
begin
    insert into utilizador_bda values (pi_username, pi_nome_familia, pi_nome, pi_morada, pi_localidade, pi_codigo_postal,
        pi_telefone, pi_email, pi_permisoes, pi_password);
end $$;

create function p_alterar_utilizador(pi_username text, pi_nome_familia text, pi_nome text, pi_morada text, pi_localidade text,
        pi_codigo_postal text, pi_telefone integer, pi_email text, pi_permisoes text, pi_password text) returns void language plpgsql as $$
begin
    update utilizador_bda set nome_familia = pi_nome_familia, nome = pi_nome, morada = pi_morada, localidade = pi_localidade,
        codigo_postal = pi_codigo_postal, telefone = pi_telefone, email = pi_email, permisoes = pi_permisoes, password = pi_password
    where username = pi_username;
end $$;

create function p_alterar_perm_utilizador(pi_username text, pi_permisoes text) returns void language plpgsql as $$
begin
    update utilizador_bda set permisoes = pi_permisoes where username = pi_username;
end $$;

create function p_confirma_utilizador(pi_username text, pi_pass text, out po_bool integer) language plpgsql as $$
begin
    select count(*) into po_bool from utilizador_bda where username = pi_username and password = pi_pass;
end $$;

create function p_confirma_utilizador_perm(pi_username text, pi_pass text, pi_familia text, out po_bool integer) language plpgsql as $$
begin
    select count(*) into po_bool from utilizador_bda
    where username = pi_username and password = pi_pass and nome_familia = pi_familia;
end $$;

create function p_nova_familia(pi_nome_familia text, pi_seg_nome text, pi_num_membros integer, pi_password text) returns void language plpgsql as $$
begin
    insert into familia values (pi_nome_familia, pi_seg_nome, pi_num_membros, pi_password);
end $$;

create function p_alterar_familia(pi_nome_familia text, pi_seg_nome text, pi_num_membros integer, pi_password text) returns void language plpgsql as $$
begin
    update familia set seg_nome_familia = pi_seg_nome, numero_membros = pi_num_membros, password = pi_password
    where nome_familia = pi_nome_familia;
end $$;

create function p_confirma_familia(pi_familia text, pi_pass text, out po_bool integer) language plpgsql as $$
begin
    select count(*) into po_bool from familia where nome_familia = pi_familia and password = pi_pass;
end $$;

create function f_get_familia(pi_username text) returns text language plpgsql as $$
begin
    return (select nome_familia from utilizador_bda where username = pi_username);
end $$;

create function proc_get_utilizador(p_i_familia text) returns setof utilizador_bda language plpgsql as $$
begin
    return query select * from utilizador_bda where nome_familia = p_i_familia order by username;
end $$;

create function proc_get_dados_utilizador(p_i_utilizador text) returns setof utilizador_bda language plpgsql as $$
begin
    return query select * from utilizador_bda where username = p_i_utilizador;
end $$;

-- Receitas

create function p_nova_receita(pi_montante integer, pi_descricao text, pi_familia text) returns void language plpgsql as $$
begin
    insert into receitas (montante, descricao, nome_familia) values (pi_montante, pi_descricao, pi_familia);
end $$;

create function p_alterar_receita(pi_receitas integer, pi_data date, pi_montante integer, pi_descricao text, pi_familia text) returns void language plpgsql as $$
begin
    update receitas set data = pi_data, montante = pi_montante, descricao = pi_descricao, nome_familia = pi_familia
    where id_receitas = pi_receitas;
end $$;

create function proc_get_receitas(p_i_familia text) returns setof receitas language plpgsql as $$
begin
    return query select * from receitas where nome_familia = p_i_familia order by id_receitas;
end $$;

-- Despesas

create function p_nova_despesa(pi_local_desp integer, pi_tipo_desp integer, pi_username text, pi_montante integer, pi_desc text, pi_estado text) returns void language plpgsql as $$
begin
    insert into despesas (id_local_despesa, id_tipo_despesa, username, montante, descricao, estado)
    values (pi_local_desp, pi_tipo_desp, pi_username, pi_montante, pi_desc, pi_estado);
end $$;

create function p_alterar_despesa(pi_gastos integer, pi_data date, pi_local_desp integer, pi_tipo_desp integer, pi_username text, pi_montante integer, pi_desc text) returns void language plpgsql as $$
begin
    update despesas set data = pi_data, id_local_despesa = pi_local_desp, id_tipo_despesa = pi_tipo_desp, username = pi_username,
        montante = pi_montante, descricao = pi_desc
    where id_gastos = pi_gastos;
end $$;

create function p_alterar_estado_despesa(pi_gastos integer, pi_estado text) returns void language plpgsql as $$
begin
    update despesas set estado = pi_estado where id_gastos = pi_gastos;
end $$;

create function proc_refcursor_despesas(pi_familia text) returns setof despesas language plpgsql as $$
begin
    return query select d.* from despesas d join utilizador_bda u on u.username = d.username
    where u.nome_familia = pi_familia order by d.id_gastos;
end $$;

create function p_despesas_agenda(pi_familia text, pi_estado text) returns setof despesas language plpgsql as $$
begin
    return query select * from proc_refcursor_despesas(pi_familia) where estado = pi_estado;
end $$;

-- The family's despesas totalled by type; with pi_data, only those of its month.
create function proc_grafico_despesas(pi_familia text, pi_data date) returns table (tipo text, total bigint) language plpgsql as $$
begin
    return query select t.descricao, sum(d.montante) from proc_refcursor_despesas(pi_familia) d
        join tipo_despesa t on t.id_tipo_despesa = d.id_tipo_despesa
    where pi_data is null or date_trunc('month', d.data) = date_trunc('month', pi_data)
    group by t.descricao order by t.descricao;
end $$;

create function proc_grafico_despesas(pi_familia text) returns table (tipo text, total bigint) language plpgsql as $$
begin
    return query select * from proc_grafico_despesas(pi_familia, null);
end $$;

create function proc_despesas_utilizador(p_i_username text) returns setof despesas language plpgsql as $$
begin
    return query select * from despesas where username = p_i_username order by id_gastos;
end $$;

create function f_devolve_despesas(pi_username text) returns setof despesas language plpgsql as $$
begin
    return query select * from proc_despesas_utilizador(pi_username);
end $$;

create function proc_despesas_local(p_i_username text, pi_local integer) returns setof despesas language plpgsql as $$
begin
    return query select * from proc_despesas_utilizador(p_i_username) where id_local_despesa = pi_local;
end $$;

create function proc_despesas_data(p_i_username text, pi_local date) returns setof despesas language plpgsql as $$
begin
    return query select * from proc_despesas_utilizador(p_i_username) where data = pi_local;
end $$;

create function proc_despesas_tipo(p_i_username text, pi_var integer) returns setof despesas language plpgsql as $$
begin
    return query select * from proc_despesas_utilizador(p_i_username) where id_tipo_despesa = pi_var;
end $$;

-- Places and types of despesas

create function p_novo_local_despesa(pi_nome_local text, pi_morada text, pi_codigo_postal text, pi_coordenadas_gps text, pi_descricao_local text) returns void language plpgsql as $$
begin
    insert into local_despesa (nome_local, morada, codigo_postal, coordenadas_gps, descricao)
    values (pi_nome_local, pi_morada, pi_codigo_postal, pi_coordenadas_gps, pi_descricao_local);
end $$;

create function p_alterar_local_despesa(pi_local_despesa integer, pi_nome_local text, pi_morada text, pi_codigo_postal text, pi_coordenadas_gps text, pi_descricao text) returns void language plpgsql as $$
begin
    update local_despesa set nome_local = pi_nome_local, morada = pi_morada, codigo_postal = pi_codigo_postal,
        coordenadas_gps = pi_coordenadas_gps, descricao = pi_descricao
    where id_local_despesa = pi_local_despesa;
end $$;

create function proc_get_local_nome() returns table (id_local_despesa integer, nome_local text) language plpgsql as $$
begin
    return query select l.id_local_despesa, l.nome_local from local_despesa l order by l.id_local_despesa;
end $$;

create function proc_get_local() returns setof local_despesa language plpgsql as $$
begin
    return query select * from local_despesa order by id_local_despesa;
end $$;

create function p_novo_tipo_despesa(pi_descr text) returns void language plpgsql as $$
begin
    insert into tipo_despesa (descricao) values (pi_descr);
end $$;

create function p_alterar_tipo_despesa(pi_tipo_despesa integer, pi_desc_local text) returns void language plpgsql as $$
begin
    update tipo_despesa set descricao = pi_desc_local where id_tipo_despesa = pi_tipo_despesa;
end $$;

create function proc_get_tipo() returns setof tipo_despesa language plpgsql as $$
begin
    return query select * from tipo_despesa order by id_tipo_despesa;
end $$;

-- The balance of the user's family: its receitas less its despesas.
create function f_saldo_disponivel(pi_username text) returns integer language plpgsql as $$
begin
    return (select coalesce(sum(montante), 0) from receitas where nome_familia = f_get_familia(pi_username))
        - (select coalesce(sum(montante), 0) from proc_refcursor_despesas(f_get_familia(pi_username)));
end $$;
