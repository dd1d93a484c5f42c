using System;
using System.Reflection;
using MideZo.Core.Model;
using MideZo.Model.Scudra.Autenticacao;
using MideZo.Model.SGWeb.AppPromocao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo
{
    public class MysqlTriggers
    {
        public MysqlTriggers()
        {
            DBHelper.CarregaConfiguracoes();
        }

        public static void CriarProcedureEpromo()
        {
            try
            {
                var sql = "drop procedure if exists proc_promocao_app_linear";
                BaseModel.ExecutaQuery(sql, false);
                sql = @"CREATE PROCEDURE `proc_promocao_app_linear`(
	                    IN `es1_num_` INT,
	                    IN `es1_empresa_` INT,
                        IN `operacao_` INT
                    )
                    LANGUAGE SQL
                    NOT DETERMINISTIC
                    CONTAINS SQL
                    SQL SECURITY DEFINER
                    COMMENT 'Procedure para gerar log de integração do e-promo'
                    BEGIN 
                        set @codigoGrupoCliente_ = (select a.grupo_cliente from es1b a inner join es1b_cab b on a.es1b_cab_codigo = b.es1b_cab_codigo and a.es1_empresa = b.es1_empresa where a.es1_num = es1_num_);
                        if(@codigoGrupoCliente_ is not null and @codigoGrupoCliente_ > 0) then
                            set @cnpjsGrupoClientes_ = (SELECT GROUP_CONCAT('""', if(cg1.cg1_tipopessoa = 'F', cg1.cg1_cpf, cg1_cgc), '""')  AS cg1_cgc  FROM cg1 WHERE cg1.cg1_ativo = 0 and cg1.cg1_ativo2 = 1 and cg1.cg1_grupo_cliente = @codigoGrupoCliente_);
                        else
                            set @cnpjsGrupoClientes_ = (null);
                        end if;
                        SET @json=(select concat(
			                    '{',
				                    '""cnpjEmpresa"":',	concat('""',a.emp_cgc,'"",'), 
				                    '""dataInicio"":', concat('""',b.es1_dtini,'"",'),
				                    '""dataTermino"":', concat('""', b.es1_dtfim, '"",'),
				                    '""precoVenda"":', concat(c.es1_prvarejo, ','), 
                                    '""codigoFamiliaErp"":', concat(d.es1_familia, ','), 
				                    '""precoPromocao"":', concat(b.es1_valor, ','),
				                    '""unidadeVenda"":', concat('""',c.es1_um,'"",'),
				                    '""tipoPromocao"":', concat(if(b.tipo = 1001,1,2),','), 
				                    '""numero"":', concat(b.es1_num,','),
                                    '""codigoSemelhanteErp"":', if(b.es1b_agrupar_semelhante = 1, concat(f.tab_cod,','), 'null,'),
                                    '""semelhantePrincipal"":', if((f.es1_cod = d.es1_cod and b.es1b_agrupar_semelhante = 1), concat('true', ','), concat('false', ',')),
                                    if(@cnpjsGrupoClientes_ = '' or @cnpjsGrupoClientes_ IS NULL, 
                                        '', 
                                    concat('""cnpjsGrupoEmpresas"":', concat('[',@cnpjsGrupoClientes_,'],'))),
				                    '""produto"":{',
					                    '""descricaoCompleta"":', concat('""',d.es1_desc,'"",'), 
					                    '""descricaoVenda"":',  if((f.es1_cod = d.es1_cod and b.es1b_agrupar_semelhante = 1), concat('""',f.tab_desc,'"",'), concat('""',d.es1_desc,'"",')),
					                    '""codigoReferenciaERP"":', concat('""', c.es1_cod, '"",'), 
					                    '""codigo_barras"":[',group_concat('{',
						                    '""numero"":', concat('""',e.es1_codbarra,'"",'),
						                    '""principal"":', concat(if(e.es1_codbarra = d.es1_codbarra, 'true', 'false'),','), 
						                    '""numeroGlobal"":', if(e.gtin=1,'true','false'),
					                    '}'),
				                    ']}',
			                    '}') as json
			                    from empresa a
			                    inner join es1b b on b.es1_empresa = a.emp_codigo
			                    inner join es1 c on b.es1_cod = c.es1_cod and b.es1_empresa = c.es1_empresa and c.es1_ativo = 1
			                    inner join es1p d on d.es1_cod = c.es1_cod and d.es1_cod
			                    inner join es1a e on e.es1_cod = c.es1_cod and e.es1a_ativo = 1
                                left join st_semelhante f ON d.es1_semelhante = f.tab_cod
			                    where a.emp_codigo=es1_empresa_ and b.es1_num = es1_num_);
	                    if (@json<>'' or operacao_ = 2) then
		                    insert into promocao_app_sgweb (operacao, promocao_codigo, promocao_empresa, json, data_hora_integracao, entidade) values (operacao_, es1_num_, es1_empresa_, @json, now(), 'PROMOCAO_APP');
                            if (operacao_ = 2) then
                                set @last_id = (select last_insert_id() as last_id);
                                delete from promocao_app_sgweb where possui_erro = 1 and promocao_codigo = es1_num_ and id < @last_id;
                            end if;
	                    end if;
                    end";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch (Exception ex)
            {
                var erro = ex.Message;
                throw;
            }
        }

        private static bool UsaEcommerce()
        {
            try
            {
                var paramEcommerce = "PROD_ECOMMERCE";
                if (Helper.ParametroExiste("ECOMMERCE_HABILITADO"))
                {
                    paramEcommerce = "ECOMMERCE_HABILITADO";
                }

                return Helper.RecuperarParametro<int>(paramEcommerce) == 2;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool UsaWmsQuebec()
        {
            try
            {
                return Helper.RecuperarParametro<int>("WMS_INTEGRACAO_EXTERNA") == 1;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static bool UsaScudra()
        {
            try
            {
                return TokenBody.ExisteConfiguracao();
            }
            catch
            {

                throw;
            }
        }

        public static bool UsaEpromo()
        {
            try
            {
                return Helper.RecuperarParametro<string>("PROMO_CAMPO_TIPO") == "SIM" && (Promocao.ExisteConfiguracao());
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static bool UsaPcp()
        {
            try
            {

                return DBHelper.LerNome("parametro", "pr_chave = 'PCP_HABILITADO' AND pr_valor = 1 and controle = 0", "pr_valor", "N") == "1";
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool UsaSiteMercado()
        {
            try
            {
                return MideZo.Model.SiteMercado.Autenticacao.TokenBody.ExisteConfiguracao();
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static bool UsaAppLinear()
        {
            try
            {
                if ((Helper.RecuperarParametro<int>("ECOMMERCE_HABILITADO") == 2) || MideZo.Model.SGWeb.AppPromocao.Promocao.ExisteConfiguracao() && (Helper.RecuperarParametro<string>("PROMO_CAMPO_TIPO") == "SIM"))
                    return true;
                return false;
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void CriarTriggerCmaUpdate()
        {
            var sql = "DROP TRIGGER if exists tg_cma_update";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = @"CREATE TRIGGER tg_cma_update AFTER update ON cma FOR EACH ROW BEGIN
                    #----------Intergração com WMS Quebec-----------------------------------------
                    set @Wms_exteno=(select p.pr_valor from parametro p where p.pr_chave = 'wms_integracao_externa' and pr_valor='1' and controle=0);
                    set @Cmd_Num=(select c.cmd_num from cmd c left join recebimento_itens ri on ri.cmd_num = c.cmd_num and ri.cmd_empresa = c.cmd_empresa and ri.cmd_serie = c.cmd_serie and ri.cmd_modelo = c.cmd_modelo and ri.cmd_emissao = c.cmd_emissao where instr((select concat(',',pr_valor,',') from parametro where pr_chave = 'TIPODOCUMENTO_INTEGRA_QUEBEC' and controle = 0),concat(',',cast(c.cmd_tipo as unsigned int), ',')) > 0 and cmd_pendentereceb = 9 and c.cmd_controle = 4 and ri.cmd_num is null and c.cmd_num=new.cmd_num and c.cmd_empresa=new.cmd_empresa limit 1);
                    if (@Wms_exteno =1) and (@cmd_num is not null) then
                            call quebec_wms_sp_logs(CONCAT(new.cmd_num,';',new.cmd_serie,';',new.cmd_modelo,';',new.cg2_cod,';',new.cmd_emissao), 'insert', 'nota_fiscal_entrada'); 
                    end if ;
                    #---------Fim------------------------------------------------------------------
                 END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCmaInsert()
        {
            var sql = "DROP TRIGGER if exists tg_cma_insert";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = @" CREATE TRIGGER tg_cma_insert AFTER insert ON cma FOR EACH ROW BEGIN
                    #----------Intergração com WMS Quebec-----------------------------------------
                    set @Wms_exteno=(select p.pr_valor from parametro p where p.pr_chave = 'wms_integracao_externa' and pr_valor='1' and controle=0);
                    set @Cmd_Num=(select c.cmd_num from cmd c left join recebimento_itens ri on ri.cmd_num = c.cmd_num and ri.cmd_empresa = c.cmd_empresa and ri.cmd_serie = c.cmd_serie and ri.cmd_modelo = c.cmd_modelo and ri.cmd_emissao = c.cmd_emissao where instr((select concat(',',pr_valor,',') from parametro where pr_chave = 'TIPODOCUMENTO_INTEGRA_QUEBEC' and controle = 0),concat(',',cast(c.cmd_tipo as unsigned int), ',')) > 0 and cmd_pendentereceb = 9 and c.cmd_controle = 4 and ri.cmd_num is null and c.cmd_num=new.cmd_num and c.cmd_empresa=new.cmd_empresa limit 1);
                    if (@Wms_exteno =1) and (@cmd_num is not null) then
                        call quebec_wms_sp_logs(CONCAT(new.cmd_num,';',new.cmd_serie,';',new.cmd_modelo,';',new.cg2_cod,';',new.cmd_emissao), 'insert', 'nota_fiscal_entrada'); 
                    end if ;
                    #---------Fim------------------------------------------------------------------
                 END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerExpedicaoInsert()
        {
            var sql = "DROP TRIGGER if exists tg_expedicao_insert";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = @"#----------Tabelas de expedição----------------------------------------------------------------
                CREATE TRIGGER tg_expedicao_insert AFTER insert ON expedicao FOR EACH ROW BEGIN
                   #------------Intergração com WMS QUEBEC
                   set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);
                   if @Wms_exteno =1 then
                       #---------Expedicao_EnviarPedidos------------------------------------------------------------------
                       Set @integracao=(concat(new.exp_empresa,';',new.exp_codigo)); #exp_empresa; exp_codigo
                       call quebec_wms_sp_logs(@integracao,'insert','expedicao_enviarpedidos');
                       #---------FIM Expedicao_EnviarPedidos--------------------------------------------------------------
                   end if;
                   #------------------Fim---------------------------------------------------------------------    
                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerExpedicaoDelete()
        {
            var sql = "DROP TRIGGER if exists tg_expedicao_delete";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = "CREATE TRIGGER tg_expedicao_delete AFTER delete ON expedicao FOR EACH ROW BEGIN\r\n                 #------------Intergração com WMS QUEBEC\r\n                     set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);\r\n                     if @Wms_exteno =1 then\r\n                         #---------Expedicao_EnviarPedidos------------------------------------------------------------\r\n                         Set @integracao=(concat(old.exp_empresa,';',old.exp_codigo)); #exp_empresa; exp_codigo Tipo=6\r\n                         call quebec_wms_sp_logs(@integracao,'delete','expedicao_enviarpedidos');\r\n                         #---------FIM Expedicao_EnviarPedidos--------------------------------------------------------\r\n                     end if;\r\n                     #------------------Fim---------------------------------------------------------------------    \r\n                 END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerLinhaProdutosDelete()
        {
            var sql = "DROP TRIGGER if exists tg_st_linhaprodutos_delete";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec()) return;
            sql = "CREATE TRIGGER tg_st_linhaprodutos_delete AFTER delete ON st_linhaprodutos FOR EACH ROW BEGIN\r\n                    #----------Intergração com WMS Quebec------------------------------------\r\n                    set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);\r\n                    if @Wms_exteno =1 then\r\n                        call quebec_wms_sp_logs(CONCAT(old.tab_cod,';',old.tab_desc), 'delete','fabricante'); \r\n                    end if; \r\n                    #----------Fim------------------------------------------------------------\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerLinhaProdutosUpdate()
        {
            var sql = "DROP TRIGGER if exists tg_st_linhaprodutos_update";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = "CREATE TRIGGER tg_st_linhaprodutos_update AFTER update ON st_linhaprodutos FOR EACH ROW BEGIN\r\n                    #----------Intergração com WMS Quebec------------------------------------------\r\n                   set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);\r\n                    if @Wms_exteno =1 then\r\n                        if (new.tab_cod<>old.tab_cod) or (new.tab_desc<>old.tab_desc) then\r\n                            call quebec_wms_sp_logs(CONCAT(new.tab_cod,';',new.tab_desc), 'update','fabricante'); \r\n                        end if;\r\n                    end if;\r\n                    #-----------Fim-------------------------------------------------------------- \r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerLinhaProdutosInsert()
        {
            var sql = "DROP TRIGGER if exists tg_st_linhaprodutos_insert";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec()) return;
            sql = " CREATE TRIGGER tg_st_linhaprodutos_insert AFTER insert ON st_linhaprodutos FOR EACH ROW BEGIN\r\n                #----------Intergração com WMS Quebec-----------------------------------------\r\n                set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);\r\n                if @Wms_exteno =1 then\r\n                    call quebec_wms_sp_logs(CONCAT(new.tab_cod,';',new.tab_desc), 'insert', 'fabricante'); \r\n                end if ;\r\n                #---------Fim------------------------------------------------------------------\r\n             END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggetFn1Delete()
        {
            var sql = "DROP TRIGGER if exists tg_Taxa_Extra_FN1";
            BaseModel.ExecutaQuery(sql, false);

            sql = "CREATE TRIGGER tg_Taxa_Extra_FN1 AFTER DELETE\r\n                ON fn1\r\n                FOR EACH ROW\r\n                BEGIN\r\n                   delete from fn1_taxaextra where fn1_num = OLD.fn1_num and fn1_empresa = OLD.fn1_empresa;\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCgvInsert()
        {
            var sql = "DROP TRIGGER if exists tg_cgv_insert";
            BaseModel.ExecutaQuery(sql, false);
            sql = "CREATE TRIGGER tg_cgv_insert AFTER INSERT\r\n                ON cgv\r\n                FOR EACH ROW\r\n                BEGIN\r\n                    if (new.ativo=1 and new.garcom!=0) then \r\n                        set @cgv_cod=(select count(cgv_cod)from cgv_exportacao where cgv_cod=new.cgv_cod);\r\n                        if @cgv_cod=0 then\r\n                            insert cgv_exportacao(cgv_cod, cgv_empresa, excluir) values (new.cgv_cod, new.cgv_empresa, 0);\r\n                        else\r\n                            update cgv_exportacao set cgv_empresa = new.cgv_empresa where cgv_cod=new.cgv_cod;\r\n                        end if;\r\n                    end if;\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCgvUpdate()
        {
            var sql = "DROP TRIGGER if exists tg_cgv_update";
            BaseModel.ExecutaQuery(sql, false);
            sql = "CREATE TRIGGER tg_cgv_update AFTER UPDATE\r\n                ON cgv\r\n                FOR EACH ROW\r\n                BEGIN\r\n                    if ((new.cgv_nome<>old.cgv_nome) or\r\n                         (new.cgv_cpf<>old.cgv_cpf) or \r\n                         (new.cgv_id<>old.cgv_id) or \r\n                         (new.cgv_end<>old.cgv_end) or\r\n                         (new.cgv_uf<>old.cgv_uf) or \r\n                         (new.cgv_compl<>old.cgv_compl) or\r\n                         (new.cgv_bairro<>old.cgv_bairro) or\r\n                         (new.cgv_cidade<>old.cgv_cidade) or\r\n                         (new.cgv_cep<>old.cgv_cep) or \r\n                         (new.cgv_dtcad<>old.cgv_dtcad) or\r\n                         (new.cgv_tel<>old.cgv_tel) or \r\n                         (new.cgv_cel<>old.cgv_cel) or\r\n                         (new.cgv_email<>old.cgv_email) or\r\n                         (new.cgv_obs<>old.cgv_obs) or\r\n                         (new.ativo<>old.ativo) or \r\n                         (new.garcom<>old.garcom) or \r\n                         (new.comissao<>old.comissao) or \r\n                         (new.cgv_libera_alterar_vendedor_pd<>old.cgv_libera_alterar_vendedor_pd) or \r\n                         (new.cgv_linear_mobile<>old.cgv_linear_mobile) or \r\n                         (new.cgv_empresa<>old.cgv_empresa) or\r\n                         (new.st_grupovendedor<>old.st_grupovendedor)) then\r\n                            set @cgv_cod=(select count(cgv_cod)from cgv_exportacao where cgv_cod=old.cgv_cod);\r\n                            if @cgv_cod=0 then\r\n                                insert cgv_exportacao(cgv_cod, cgv_empresa, excluir) values (new.cgv_cod, new.cgv_empresa, (case when new.ativo=1 and new.garcom!=0 then 0 else 1 end)); \r\n                            else\r\n                                update cgv_exportacao set cgv_empresa = new.cgv_empresa, excluir = (case when new.ativo=1 and new.garcom!=0 then 0 else 1 end) where cgv_cod=old.cgv_cod;\r\n                            end if;\r\n                    end if;\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCgvDelete()
        {
            var sql = "DROP TRIGGER if exists tg_cgv_delete";
            BaseModel.ExecutaQuery(sql, false);

            sql = "CREATE TRIGGER tg_cgv_delete AFTER DELETE\r\n                ON cgv\r\n                FOR EACH ROW\r\n                BEGIN\r\n                    set @cgv_cod=(select count(cgv_cod)from cgv_exportacao where cgv_cod=old.cgv_cod);\r\n                    if @cgv_cod=0 then\r\n                        insert cgv_exportacao(cgv_cod, cgv_empresa, excluir) values (old.cgv_cod, old.cgv_empresa, 1);\r\n                    else\r\n                        update cgv_exportacao set excluir=1 where cgv_cod=old.cgv_cod;\r\n                    end if;\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerMfeAutorizadoraInsert()
        {
            var sql = "DROP TRIGGER if exists Add_UUID";
            BaseModel.ExecutaQuery(sql, false);

            sql = @"CREATE TRIGGER `Add_UUID` BEFORE INSERT ON `mfe_autorizadora` FOR EACH ROW SET NEW.GUID = UUID()";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggetFn2Delete()
        {
            var sql = "DROP TRIGGER if exists tg_Taxa_Extra_FN2";
            BaseModel.ExecutaQuery(sql, false);

            sql = "CREATE TRIGGER tg_Taxa_Extra_FN2 AFTER DELETE\r\n                ON fn2\r\n                FOR EACH ROW\r\n                BEGIN\r\n                    delete from fn2_taxaextra where fn2_num = OLD.fn2_num and fn2_empresa = OLD.fn2_empresa;\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerEs1Insert()
        {
            try
            {
                var sql = "DROP TRIGGER if exists tg_es1_insert";
                BaseModel.ExecutaQuery(sql, false);
                var sqlScudra = "";
                var sqlSiteMercado = "";
                var usaScudra = UsaScudra();
                var usaSiteMercado = UsaSiteMercado();
                if (usaScudra)
                {
                    sqlScudra = "call proc_scudra_produto_status(new.es1_cod, new.es1_empresa, new.es1_ativo, new.es1_suspenso);";
                }
                if (usaSiteMercado)
                {
                    sqlSiteMercado = "call proc_site_mercado_produto(new.es1_cod, new.es1_empresa);";
                }
                if (usaScudra || usaSiteMercado)
                {
                    sql = @"CREATE TRIGGER `tg_es1_insert` AFTER INSERT ON `es1` FOR EACH ROW BEGIN       
                                        " + sqlScudra + @"
                                        " + sqlSiteMercado + @"
                                        END;";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch
            {

            }
        }

        public static void CriarProceduresEcommerce()
        {
            try
            {
                if (UsaEcommerce())
                {
                    var sql = "DROP PROCEDURE if EXISTS vipcommerce_produtosalterardos;";
                    BaseModel.ExecutaQuery(sql, false);

                    // Criar Procedure do e-commerce
                    sql = @" create procedure vipcommerce_produtosalterardos (in es1_cod int(10), in es1_empresa smallint(3))
                              begin 
 	                             replace into es1_web_alterados set es1_web_alterados.es1_cod = es1_cod, es1_web_alterados.es1_empresa = es1_empresa,
 	                             es1_web_alterados.dt_alt = date_format(now(),'%y-%m-%d'), es1_web_alterados.hr_alt = date_format(now(),'%H:%i:%s'),
 	                             es1_web_alterados.es1_promo = 0; 
                              end;";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void CriarTriggerEs1Update()
        {
            try
            {
                var usaEcommerce = UsaEcommerce();
                var usaScudra = UsaScudra();
                var usaWmsQuebec = UsaWmsQuebec();
                var usaEpromo = UsaEpromo();
                var usaPcp = UsaPcp();
                var usaSiteMercado = UsaSiteMercado();
                var sqlEcommerce = "";
                var sqlWmsQuebec = "";
                var sqlScudra = "";
                var sqlEpromo = "";
                var sqlPcp = "";
                var sqlSiteMercado = "";

                var sql = "DROP TRIGGER if exists tg_es1_update";
                BaseModel.ExecutaQuery(sql, false);
                if (usaSiteMercado)
                {
                    sqlSiteMercado = " if (old.es1_prvarejo <> new.es1_prvarejo) or (old.es2_qatu <> new.es2_qatu) THEN\r\n                                              call proc_site_mercado_produto(new.es1_cod, new.es1_empresa); \r\n                                        END IF;";
                }
                if (usaEcommerce)
                {
                    sqlEcommerce = @"IF new.es1_lojavirtual = 1 and ((old.es1_prvarejo <> new.es1_prvarejo) or (old.es2_qatu <> new.es2_qatu)) THEN
	                                            call vipcommerce_produtosalterardos(new.es1_cod, new.es1_empresa);                                                            
                                            END IF;";
                }

                if (usaWmsQuebec)
                {
                    sqlWmsQuebec = @"IF (new.es1_referencia <> old.es1_referencia) or (new.es1_composto <> old.es1_composto) THEN
					                                            Set @integracao=(select 
										                                concat(p.es1_cod,';',
										                                left(d.es1_desc, 100),';',
										                                    'UNICA',';',                                                            
										                                d.es1_linhaprod,';',
										                                (case when p.es1_composto=0 then 1 else 3 end),';',
										                                d.es1_familia, ';', new.es1_referencia) as integracao
										                                from es1 p, es1p d
										                                where p.es1_cod = d.es1_cod
										                                and p.es1_cod  = new.es1_cod and p.es1_empresa in (select empresa from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor=1) limit 1);
					                                            call quebec_wms_sp_logs(@integracao,'update','produto');					                      
                                            END IF;";
                }

                if (usaScudra)
                {
                    sqlScudra = @"IF (new.cg9_cod <> old.cg9_cod) or (new.es1_um <> old.es1_um) or (new.es1_qembv <> old.es1_qembv) or (new.cg2_cod <> old.cg2_cod) THEN
							                                call proc_scudra_produto_inserir_atualizar(new.es1_cod,new.es1_empresa);
                                    END IF;
                                    IF (new.es1_suspenso <> old.es1_suspenso) or (new.es1_ativo <> old.es1_ativo) THEN
                                        call proc_scudra_produto_status(new.es1_cod, new.es1_empresa, new.es1_ativo, new.es1_suspenso);
                                    END IF;";
                }

                if (usaEpromo)
                {
                    sqlEpromo = @"if (old.es1_prvarejo <> new.es1_prvarejo) then
                                        set @codigo_promocao = (SELECT a.es1_num
                                                               FROM es1b a
                                                               INNER JOIN login_sgweb_tipopromo b ON b.tipopromo = a.tipo 
                                                               WHERE a.es1b_ativo = 1 AND a.es1_ativo = 1 AND a.es1_empresa = new.es1_empresa AND a.es1_cod = new.es1_cod AND b.exportaapp = 1 AND CURDATE() BETWEEN es1_dtini AND es1_dtfim);
                                        if(@codigo_promocao is not null AND @codigo_promocao > 0) then
                                            call proc_promocao_app_linear(@codigo_promocao, new.es1_empresa, 2);
                                            call proc_promocao_app_linear(@codigo_promocao, new.es1_empresa, 1); 
                                        end if;
                                      end if;";
                }
                if (usaPcp)
                {
                    sqlPcp = @"if ((SELECT pr_valor FROM parametro WHERE pr_chave = 'PCP_HABILITADO' AND empresa = new.es1_empresa and controle = 0) = 1) then 
                                      if (old.es1_ativo = 1 and new.es1_ativo = 0) then
                                         DELETE FROM pcp_calendario_itens WHERE es1_cod = new.es1_cod and empresa_producao = new.es1_empresa;
                                      end if;
                                   end if;";
                }
                if (usaEcommerce || usaScudra || usaWmsQuebec || usaEpromo || usaPcp || usaSiteMercado)
                {
                    sql = @"CREATE TRIGGER `tg_es1_update` AFTER UPDATE ON `es1` FOR EACH ROW BEGIN       
                                        " + sqlEcommerce + @"
                                        " + sqlWmsQuebec + @"
                                        " + sqlScudra + @"
                                        " + sqlEpromo + @"
                                        " + sqlPcp + @"
                                        " + sqlSiteMercado + @"
                                        END;";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerEs1pUpdate()
        {
            try
            {
                var usaWmsQuebec = UsaWmsQuebec();
                var usaScudra = UsaScudra();
                var usaSiteMercado = UsaSiteMercado();
                var sqlWmsQuebec = "";
                var sqlScudra = "";
                var sqlSiteMercado = "";
                var sql = "DROP TRIGGER if exists tg_es1p_update";
                BaseModel.ExecutaQuery(sql, false);
                if (usaWmsQuebec)
                {
                    sqlWmsQuebec = @"IF (new.es1_desc <> old.es1_desc) or (new.es1_familia <> old.es1_familia) THEN
							                Set @integracao=(select 
										                concat(p.es1_cod,';',
										                left(d.es1_desc, 100),';',
											                'UNICA',';',
										                d.es1_linhaprod,';',
										                (case when p.es1_composto=0 then 1 else 3 end),';',
										                d.es1_familia, ';', p.es1_referencia) as integracao
										                from es1 p, es1p d
										                where p.es1_cod = d.es1_cod
										                and p.es1_cod  = new.es1_cod and p.es1_empresa in (select empresa from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor=1) limit 1);
							                call quebec_wms_sp_logs(@integracao,'update','produto');
                                        END IF;";
                }

                if (usaScudra)
                {
                    sqlScudra = @"IF (new.es1_desc <> old.es1_desc) or (new.es1_familia <> old.es1_familia) or (new.es1_departamento <> old.es1_departamento) or (new.es1_secao <> old.es1_secao) THEN
							            call proc_scudra_produto_inserir_atualizar(new.es1_cod,1);
                                    END IF;";
                }

                if (usaSiteMercado)
                {
                    sqlSiteMercado = @"IF (new.es1_desc <> old.es1_desc) or (new.es1_familia <> old.es1_familia) or (new.es1_departamento <> old.es1_departamento) or (new.es1_secao <> old.es1_secao) THEN
							                call proc_site_mercado_produto(new.es1_cod, 1); 
                                        END IF;";
                }

                if (usaScudra || usaWmsQuebec || usaSiteMercado)
                {
                    sql = @"CREATE TRIGGER `tg_es1p_update` AFTER UPDATE ON `es1p` FOR EACH ROW BEGIN     				      
                                            " + sqlWmsQuebec + @"
                                            " + sqlScudra + @"
                                            " + sqlSiteMercado + @"
                                            END;";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerEs1pInsert()
        {
            try
            {
                var sql = "DROP TRIGGER if exists scanntech_tg_produto_insert";
                BaseModel.ExecutaQuery(sql, false);

                sql = "DROP TRIGGER if exists tg_es1p_insert";
                BaseModel.ExecutaQuery(sql, false);
                var sqlWmsQuebec = "";
                var sqlSiteMercado = "";
                if (UsaWmsQuebec())
                {
                    sqlWmsQuebec = @"Set @integracao=(select concat(p.es1_cod,';', left(d.es1_desc, 100),';', 'UNICA',';',
							            d.es1_linhaprod,';',
							            (case when p.es1_composto=0 then 1 else 3 end),';',d.es1_familia, ';', p.es1_referencia) as integracao
							            from es1 p, es1p d
							            where p.es1_cod = d.es1_cod
							            and   p.es1_cod = new.es1_cod limit 1
						            ); 
					                   call quebec_wms_sp_logs(@integracao,'insert','produto');";
                }
                if (UsaSiteMercado())
                {
                    sqlSiteMercado = "call proc_site_mercado_produto(new.es1_cod, 1);";
                }
                if (UsaSiteMercado() || UsaWmsQuebec())
                {
                    sql = @"CREATE TRIGGER `tg_es1p_insert` AFTER INSERT ON `es1p` FOR EACH ROW BEGIN
                                            " + sqlWmsQuebec + @"
                                            " + sqlSiteMercado + @"
                               END; ";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void CriarTriggerEs1pDelete()
        {
            try
            {
                var sql = "DROP TRIGGER if exists scanntech_tg_produto_delete";
                BaseModel.ExecutaQuery(sql, false);

                sql = "DROP TRIGGER if exists tg_es1p_delete";
                BaseModel.ExecutaQuery(sql, false);
                var usaWmsQuebec = UsaWmsQuebec();
                var usaScudra = UsaScudra();
                var sqlWmsQuebec = "";
                var sqlScudra = "";
                if (usaScudra)
                {
                    sqlScudra = "call proc_scudra_produto_inativar(old.es1_codbarra, old.es1_cod, old.es1_desc);";
                }
                if (usaWmsQuebec)
                {
                    sqlWmsQuebec = @"Set @integracao=(concat(old.es1_cod,';','UNICA'));
                                        call quebec_wms_sp_logs(@integracao,'delete','produto');";
                }
                if (usaWmsQuebec || usaScudra)
                {
                    sql = @"CREATE TRIGGER `tg_es1p_delete` AFTER DELETE ON `es1p` FOR EACH ROW BEGIN                                        
                                            " + sqlWmsQuebec + @"
                                            " + sqlScudra + @"
                                            END";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerEs1aUpdate()
        {
            var usaWmsQuebec = UsaWmsQuebec();
            var sqlWmsQuebec = "";

            var sql = "DROP TRIGGER if exists tg_es1a_update";
            BaseModel.ExecutaQuery(sql, false);
            if (usaWmsQuebec)
            {
                sqlWmsQuebec = @"IF (new.es1_codbarra <> old.es1_codbarra) THEN
							                Set @integracao=(select 
										                concat(p.es1_cod,';',
										                left(d.es1_desc, 100),';',
											                'UNICA',';',
										                d.es1_linhaprod,';',
										                (case when p.es1_composto=0 then 1 else 3 end),';',
										                d.es1_familia, ';', p.es1_referencia) as integracao
										                from es1 p, es1p d
										                where p.es1_cod = d.es1_cod
										                and p.es1_cod  = new.es1_cod and p.es1_empresa in (select empresa from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor=1) limit 1);
							                call quebec_wms_sp_logs(@integracao,'update','produto');
                                        END IF;";
            }

            if (usaWmsQuebec)
            {
                sql = @"CREATE TRIGGER `tg_es1a_update` AFTER UPDATE ON `es1a` FOR EACH ROW BEGIN     				      
                                            " + sqlWmsQuebec + @"
                                            END;";
                BaseModel.ExecutaQuery(sql, false);
            }
        }

        public static void CriarProcedureScudraInserirAtualizarProduto()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_produto_inserir_atualizar`(
	                                IN `es1_cod_` INT,
	                                IN `es1_empresa_` INT                 
                                )
                                LANGUAGE SQL
                                NOT DETERMINISTIC
                                CONTAINS SQL
                                SQL SECURITY DEFINER
                                COMMENT 'Cria registro de integração para produto SCUDRA'
                                BEGIN 
                                SET @JSON = (SELECT cast(CONCAT(
	                                '{""agreed_price"":',a.es1_prvarejo,
	                                 if(d.es1_cod IS NOT NULL, 
			                            CONCAT(',""barcodes"":[', GROUP_CONCAT('""', d.es1_codbarra ,'""'), ']'),
                                        CONCAT(',""barcodes"":[""', b.es1_codbarra, '""]')),
	                                ',""commonly_purchased_in_quotation"":', if (a.es1_cotacao = 1, 'true', 'false'),
	                                ',""default_buyer_id"":', if (a.cg9_cod = 0, 'null', a.cg9_cod),
	                                ',""default_markup"":', a.es1_margemcom,
	                                ',""default_sellout_packaging_format"":""',a.es1_um,'""',
	                                ',""default_sellout_packaging_size"":', a.es1_qembv,
	                                ',""default_supplier_id"":', if (a.cg2_cod = 0, 'null', a.cg2_cod),
	                                ',""department_id"":', if (b.es1_departamento = 0, 'null', b.es1_departamento),
	                                if (c.es1_cod IS NULL, '',
	                                CONCAT(',""dimensions"": {',
                                                    '""depth"":', c.es1_profundidade,
                                                    ',""height"":', c.es1_altura,
                                                    ',""width"":', c.es1_largura,
                                                  '}')),
	                                ',""family_id"":', if (b.es1_familia = 0, 'null', b.es1_familia),
	                                ',""section_id"":', if (b.es1_secao = 0, 'null', b.es1_secao),
	                                ',""is_active"":', if (a.es1_ativo = 1, 'true', 'false'),
	                                ',""name""', ':""',replace(b.es1_desc, '""', ''),'""}') AS CHAR) AS JSON
                                FROM es1 a
                                INNER JOIN es1p b ON a.es1_cod = b.es1_cod
                                LEFT JOIN es1w c ON a.es1_cod = c.es1_cod AND a.es1_empresa = c.es1_empresa
                                INNER JOIN es1a d ON d.es1_cod = a.es1_cod
                                WHERE a.es1_cod = es1_cod_ AND a.es1_empresa = 1);
                                    if (@JSON <> '') then
                                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, es1_cod_, 1, @json, NOW(), 1);
                                    else
                                        replace into produtos_nao_enviados_scudra(codigo_produto, codigo_empresa) values (es1_cod_, es1_empresa_);
                                    end if;
                                end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerEs1bInsert()
        {
            try
            {
                var usaAppLinear = UsaAppLinear();
                var usaSiteMercado = UsaSiteMercado();
                var sqlAppLinear = "";
                var sqlAppLinear2 = "";
                var sqlSiteMercado = "";
                var sql = "DROP TRIGGER if exists vipcommerce_promocaoinclusao";
                BaseModel.ExecutaQuery(sql, false);
                sql = "DROP TRIGGER if exists tg_es1b_insert_app";
                BaseModel.ExecutaQuery(sql, false);
                if (usaAppLinear)
                {
                    sqlAppLinear = @"set @promocao_app = (select p.pr_valor from parametro p where p.pr_chave = 'PROMO_CAMPO_TIPO' and p.controle = 0); 
                                IF @promocao_app = 'SIM' THEN
                                   IF new.es1b_ativo = 1 and new.es1_dtfim >= curdate() and new.tipo in (SELECT tipopromo FROM login_sgweb_tipopromo WHERE exportaapp = 1) THEN
       		                            call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 1);
                                   END IF;
                                END IF;";
                    sqlAppLinear2 = @"if (select es1_cod from es1_web where es1_cod = new.es1_cod and es1_empresa = new.es1_empresa) > 0 then
                                    replace into es1_web_alterados set es1_cod = new.es1_cod, es1_empresa = new.es1_empresa,
                                    dt_alt = date_format(now(), '%y-%m-%d'), hr_alt = date_format(now(), '%H:%i:%s'), es1_promo = 1;
                                end if;";
                }
                if (usaSiteMercado)
                {
                    sqlSiteMercado = "call proc_site_mercado_produto(new.es1_cod, new.es1_empresa);";
                }

                sql = @"CREATE TRIGGER `tg_es1b_insert_app` AFTER INSERT ON `es1b` FOR EACH ROW BEGIN ";
                if (BaseModel.TabelaExiste("es1_web_alterados") && BaseModel.TabelaExiste("es1_web"))
                {
                    sql = sql + @" " + sqlAppLinear2 + @"                                            
                                 " + sqlAppLinear;
                }
                else
                {
                    sql = sql + sqlAppLinear;
                }
                sql = sql + sqlSiteMercado;
                if (usaAppLinear || usaSiteMercado)
                {
                    sql = sql + @" END ";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                SinalizarErroTriggersEpromo(ex);
                throw;
            }
        }

        public static void CriarTriggerEs1bUpdate()
        {
            try
            {
                var usaAppLinear = UsaAppLinear();
                var usaSiteMercado = UsaSiteMercado();
                var sqlAppLinear = "";
                var sqlSiteMercado = "";

                var sql = "DROP TRIGGER if exists tg_es1b_update_app";
                BaseModel.ExecutaQuery(sql, false);
                if (usaSiteMercado)
                {
                    sqlSiteMercado = @" if (old.es1b_ativo = 0 and new.es1b_ativo = 1) or (old.es1_valor <> new.es1_valor) THEN
                                              call proc_site_mercado_produto(new.es1_cod, new.es1_empresa); 
                                        END IF;";
                }
                if (usaAppLinear)
                {
                    sqlAppLinear = @"set @promocao_app = (select p.pr_valor from parametro p where p.pr_chave = 'PROMO_CAMPO_TIPO' and p.controle = 0);                                     
                          set @tipo_valido_para_app = ((new.tipo in (SELECT tipopromo FROM login_sgweb_tipopromo WHERE exportaapp = 1)) or (select true from promocoes_epromo where es1b_id = new.es1_num));
                          set @tipo_era_valido_para_app = (old.tipo in (SELECT tipopromo FROM login_sgweb_tipopromo WHERE exportaapp = 1));
                          set @foi_ativada = (old.es1b_ativo = 0 and new.es1b_ativo = 1);
                          set @foi_inativada = (old.es1b_ativo = 1 and new.es1b_ativo = 0) or (old.es1_dtfim >= curdate() and new.es1_dtfim < curdate());
                          set @mudou_a_data = ((old.es1_dtfim != new.es1_dtfim) or (old.es1_dtini != new.es1_dtini));
                          set @mudou_tipo = ((old.tipo in (SELECT tipopromo FROM login_sgweb_tipopromo WHERE exportaapp = 1) and new.tipo in (SELECT tipopromo FROM login_sgweb_tipopromo WHERE exportaapp = 1)) and old.tipo <> new.tipo);
                          set @mudou_para_tipo_invalido_no_app = ((@tipo_era_valido_para_app and not @tipo_valido_para_app) and old.tipo <> new.tipo);
                          set @mudou_para_tipo_valido_no_app = ((not @tipo_era_valido_para_app and @tipo_valido_para_app) and old.tipo <> new.tipo);
                          set @data_valida = (new.es1_dtfim >= curdate());
                          set @data_era_valida = (old.es1_dtfim >= curdate());
                          set @promocao_ativa = (new.es1b_ativo = 1);
                          set @mudou_para_data_valida = (old.es1_dtfim < curdate() and new.es1_dtfim >= curdate());                          
                          set @mudou_grupo_cliente = (old.grupo_cliente <> new.grupo_cliente);
  
                           IF @promocao_app = 'SIM' THEN
     	                        IF (@foi_ativada and @data_valida and @tipo_valido_para_app) THEN	    
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 1);
                              ELSEIF (@mudou_para_tipo_valido_no_app and @data_valida and @promocao_ativa) THEN
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 1);      
                              ELSEIF (@mudou_para_data_valida  and @promocao_ativa and @tipo_valido_para_app and not @tipo_era_valido_para_app) THEN                                 
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 1);               
                              ELSEIF (@mudou_para_data_valida  and @promocao_ativa and @tipo_valido_para_app and @tipo_era_valido_para_app) THEN                                 
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 2);
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 1);               
                              ELSEIF ((@mudou_a_data or @mudou_tipo or @mudou_grupo_cliente) and (@data_valida and @promocao_ativa and @tipo_valido_para_app)) THEN
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 2);
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 1);
                              ELSEIF ((@foi_inativada or @mudou_para_tipo_invalido_no_app) and (@data_era_valida)) THEN
                                 call proc_promocao_app_linear(new.es1_num, new.es1_empresa, 2);
                              END IF;
                          END IF;";
                }

                if (usaAppLinear || usaSiteMercado)
                {
                    sql = @"CREATE TRIGGER `tg_es1b_update_app` AFTER UPDATE ON `es1b` FOR EACH ROW BEGIN       
                                        " + sqlAppLinear + @"
                                        " + sqlSiteMercado + @"
                                        END;";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                SinalizarErroTriggersEpromo(ex);
                throw;
            }
        }

        public static void CriarTriggerEs1bDelete()
        {
            try
            {
                var sqlAppLinear = "";

                var sql = "DROP TRIGGER if exists vipcommerce_promocaoexclusao";
                BaseModel.ExecutaQuery(sql, false);
                sql = "DROP TRIGGER if exists tg_es1b_delete_app";
                BaseModel.ExecutaQuery(sql, false);
                if (BaseModel.TabelaExiste("es1_web_alterados") && BaseModel.TabelaExiste("es1_web") && UsaEcommerce())
                {
                    sqlAppLinear = @"if not (select es1_cod from es1_web_alterados where es1_cod = old.es1_cod and es1_empresa = old.es1_empresa and es1_promo = 1) = 0 then
		                              delete from es1_web_alterados where es1_cod = old.es1_cod and es1_empresa = old.es1_empresa;
	                              else
		                              if (select es1_cod from es1_web where es1_cod = old.es1_cod and es1_empresa = old.es1_empresa) > 0 then 
			                              replace into es1_web_alterados set es1_cod = old.es1_cod, es1_empresa = old.es1_empresa, dt_alt = date_format(now(),'%y-%m-%d'), hr_alt = date_format(now(),'%H:%i:%s'), es1_promo = 0;
		                              end if;
	                              end if;";
                }
                sql = @"CREATE TRIGGER `tg_es1b_delete_app` AFTER DELETE ON `es1b` FOR EACH ROW begin
                           " + sqlAppLinear + @"
                           set @promocao_app = (select p.pr_valor from parametro p where p.pr_chave = 'PROMO_CAMPO_TIPO' and p.controle = 0); 
                           set @promocao_epromo = (select true from promocoes_epromo where es1b_id = old.es1_num);
                            IF @promocao_app = 'SIM' THEN
	                            IF ((old.es1_ativo = 1 and old.es1b_ativo = 1 and old.es1_dtfim >= curdate() and old.tipo in (SELECT tipopromo FROM login_sgweb_tipopromo WHERE exportaapp = 1)) or @promocao_epromo) THEN
       	                            call proc_promocao_app_linear(old.es1_num, old.es1_empresa, 2);
                                END IF;
                            END IF;" +
                           @" END";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                SinalizarErroTriggersEpromo(ex);
                throw;
            }
        }

        public static bool PermiteCriarTriggersNaEs1b()
        {
            try
            {
                if ((Helper.RecuperarParametro<int>("ECOMMERCE_HABILITADO") == 2) || MideZo.Model.SGWeb.AppPromocao.Promocao.ExisteConfiguracao() && (Helper.RecuperarParametro<string>("PROMO_CAMPO_TIPO") == "SIM"))
                    return true;
                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool PermiteCriarTriggersScudra()
        {
            try
            {
                return UsaScudra();
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void CriarProcedureLogReservaEstoque()
        {
            try
            {
                var sql = "drop procedure if exists `proc_gerar_log_reserva_estoque`;";
                BaseModel.ExecutaQuery(sql, false);

                sql = @"CREATE PROCEDURE `proc_gerar_log_reserva_estoque`(
                                           IN `reserva_estoque_id_` INT,
                                           IN `estoque_id_` INT,
                                           IN `modulo_id_` INT,
                                           IN `entidade_id_` INT,
                                           IN `entidade_empresa_id_` INT,
                                           IN `entidade_sequencial_id_` INT,
                                           IN `quantidade_anterior_` DECIMAL(16,3),
                                           IN `quantidade_` DECIMAL (16,3),
                                           IN `operacao_` VARCHAR(10)
                                         )
                                         LANGUAGE SQL
                                         NOT DETERMINISTIC
                                         CONTAINS SQL
                                         SQL SECURITY DEFINER
                                         COMMENT 'Procedure para gerar log da reserva de estoque'
                                         BEGIN
                                        INSERT INTO reserva_estoques_logs (reserva_estoque_id,estoque_id,modulo_id,entidade_id,entidade_empresa_id,
                                             entidade_sequencial_id,quantidade_anterior,data,hora,quantidade,operacao) VALUES (reserva_estoque_id_,estoque_id_,modulo_id_,
                                             entidade_id_,entidade_empresa_id_,entidade_sequencial_id_,quantidade_anterior_,NOW(),NOW(),quantidade_,operacao_);
                                             DELETE FROM reserva_estoques_logs WHERE DATA < DATE_SUB(CURDATE(), INTERVAL 15 DAY);
                                         END;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }

        public static void CriarProcedureWmsQuebec()
        {
            try
            {
                var sql = "drop procedure if exists `quebec_wms_sp_logs`;";
                BaseModel.ExecutaQuery(sql, false);
                if (!UsaWmsQuebec())
                {
                    return;
                }
                // Criar Procedure do WMS Quebec
                sql = @"CREATE PROCEDURE quebec_wms_sp_logs(IN integracao_ TEXT, IN operacao_ VARCHAR(32), IN entidade_integracao_ VARCHAR(64)) BEGIN 
                         SET @Id=(SELECT id FROM quebec_wms_logs
                                    WHERE
                                    integracao=integracao_ AND
                                    entidade_integracao=(CASE entidade_integracao_ WHEN 'fabricante' THEN 1 WHEN 'fornecedor' THEN 2 WHEN 'classe' THEN 3 WHEN 'produto' THEN 4 END) AND operacao=(CASE operacao_ WHEN 'implantacao' THEN 0 WHEN 'insert' THEN 1 WHEN 'update' THEN 2 WHEN 'delete' THEN 3 END)
                                    );
                         DELETE FROM quebec_wms_logs WHERE id=@id;
                         #----------fabricante----------
                         if entidade_integracao_='fabricante' then
                            if operacao_ = 'insert' then 
                                delete from quebec_wms_logs where entidade_integracao=1 and integracao=integracao_;
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, chave, operacao) values(now(),1,integracao_,null,1);
                            elseif operacao_ = 'implantacao' then 
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, chave, operacao)
                                select now(), 1, concat(linha.tab_cod,';',linha.tab_desc), null, 0 from st_linhaprodutos linha where linha.tab_desc is not null and linha.tab_desc <> '';
                            elseif operacao_ = 'update' then #update
                                INSERT INTO quebec_wms_logs(DATA, entidade_integracao, integracao, operacao) VALUES(NOW(), 1, integracao_, 2);
                            elseif operacao_ = 'delete' THEN #delete
                                INSERT quebec_wms_logs(DATA, entidade_integracao, integracao, operacao) VALUES(NOW(), 1, integracao_, 3); 
                            end if;
                         end if;
                         #----------fornecedores----------
                         if entidade_integracao_='fornecedor' then
                                if operacao_ = 'insert' then #insert
                                    insert quebec_wms_logs(data, entidade_integracao, integracao, operacao) values(now(), 2, integracao_, 1); 
                                elseif operacao_ = 'update' then /*update*/
                                    insert quebec_wms_logs(data, entidade_integracao, integracao, operacao) values(now(), 2, integracao_, 2);
                                elseif operacao_ = 'delete' then /*delete*/
                                    insert quebec_wms_logs(data, entidade_integracao, integracao, operacao) values(now(), 2, integracao_, 3);
                                elseif operacao_ = 'implantacao' then /*implantacao*/
                                    insert quebec_wms_logs(data, entidade_integracao, integracao, operacao)(
                                    select now() as data, 2 as entidade_integracao, concat(cg2_cod,';',cg2_cgc,';',cg2_inscestad,';', cg2_nome) as integracao, 0 as operacao
                                    from cg2 where cg2_ativo = 0 order by cg2_cod); 
                                end if;
                         end if;
                         #----------Classificação de Produtos----------
                         if entidade_integracao_='classe' then 
                                if operacao_ = 'insert' then 
                                    insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                    values(now(), 3, integracao_, 1); 
                                elseif operacao_ = 'update' then #update
                                    INSERT INTO quebec_wms_logs(DATA, entidade_integracao, integracao, operacao) VALUES(NOW(), 3, integracao_, 2);
                                elseif operacao_ = 'delete' THEN #delete
                                    INSERT quebec_wms_logs(DATA, entidade_integracao, integracao, operacao) VALUES(NOW(), 3, integracao_, 3); 
                                elseif operacao_ = 'implantacao' THEN #implantacao
                                    INSERT quebec_wms_logs(DATA, entidade_integracao, integracao, operacao)(
                                    SELECT NOW() AS DATA, 3, CONCAT(tab_cod,';',tab_desc,';','') AS integracao, 0 AS operacao
                                    FROM st_familia ORDER BY tab_cod);
                                END IF;
                         END IF;
                         #----------Produtos----------------------------------
                         if entidade_integracao_='produto' then
                                delete from quebec_wms_logs where data_erro is null and operacao in (1, 2) and entidade_integracao=4 and integracao=integracao_;
                                if operacao_ = 'insert' then 
                                    insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                    values(now(), 4, integracao_, 1);
                                elseif operacao_ = 'update' then 
                                    insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                    values(now(), 4, integracao_, 2);
                               elseif operacao_ = 'delete' then 
                                    insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                    values(now(), 4, integracao_, 3);            
                               elseif operacao_ = 'implantacao' then #implantacao
                                        INSERT quebec_wms_logs(DATA, entidade_integracao, integracao, operacao)(
                                        SELECT NOW() AS DATA, 4 AS entidade_integracao, CONCAT(p.es1_cod,';', LEFT(d.es1_desc, 100),';','UNICA',';',
                                                d.es1_linhaprod,';',
                                                (CASE WHEN p.es1_composto=0 THEN 1 ELSE 3 END),';',
                                               d.es1_familia, ';', p.es1_referencia) AS integracao, 0 AS operacao
                                                FROM es1 p, es1p d WHERE p.es1_cod = d.es1_cod and p.es1_ativo = 1 GROUP BY p.es1_cod);
                                 END IF;
                         END IF; 
                         #----------Expedicao_EnviarPedidos----------------
                         if entidade_integracao_='expedicao_enviarpedidos' then
                            if operacao_ = 'insert' then
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                values(now(), 6, integracao_, 1); 
                            elseif operacao_ = 'delete' then
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                values(now(), 6, integracao_, 3); 
                            elseif operacao_ = 'implantacao' then
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                select now(), 6, concat(exp_codigo,';',exp_empresa), 0 from expedicao where exp_status=0;
                            end if;
                         end if;
                         #----------Nota_Fiscal_Entrada--------------------
                         if entidade_integracao_='nota_fiscal_entrada' then
                            if operacao_ = 'insert' then
                                delete from quebec_wms_logs where integracao=integracao_ and entidade_integracao=5;                         
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                values(now(), 5, integracao_, 1); 
                            elseif operacao_ = 'delete' then
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                values(now(), 5, integracao_, 3); 
                            elseif operacao_ = 'implantacao' then
                                insert into quebec_wms_logs(data, entidade_integracao, integracao, operacao)
                                select now(), 5, concat(cmd_num,';',cmd_serie,';',cmd_modelo,';',cg2_cod,';',cmd_emissao), 0  from cmd where cmd_controle = 4 and cmd_pendentereceb = 9 and cmd_tipo in (select pr_valor from parametro where pr_chave = 'TIPODOCUMENTO_INTEGRA_QUEBEC' and controle = 0);
                            end if;
                         end if; 
                         end;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }

        public static void CriarTriggerReservaEstoquesUpdate()
        {
            try
            {
                var sql = "DROP TRIGGER IF EXISTS `tg_reserva_estoques_update`";
                BaseModel.ExecutaQuery(sql, false);
                sql = @"CREATE TRIGGER `tg_reserva_estoques_update` AFTER UPDATE ON `reserva_estoques` 
                FOR EACH ROW
                BEGIN
                    CALL proc_gerar_log_reserva_estoque(new.id, new.estoque_id, new.modulo_id, new.entidade_id, new.entidade_empresa_id, new.entidade_sequencial_id, old.quantidade, new.quantidade, 'UPDATE');
                END;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }
        public static void CriarTriggerReservaEstoquesDelete()
        {
            try
            {
                var sql = "DROP TRIGGER IF EXISTS `tg_reserva_estoques_delete`";
                BaseModel.ExecutaQuery(sql, false);
                sql = @"CREATE TRIGGER `tg_reserva_estoques_delete` BEFORE DELETE ON `reserva_estoques`
                FOR EACH ROW
                BEGIN
                    CALL proc_gerar_log_reserva_estoque(old.id, old.estoque_id, old.modulo_id, old.entidade_id, old.entidade_empresa_id, old.entidade_sequencial_id, null, old.quantidade, 'DELETE');
                END;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }
        public static void CriarTriggerReservaEstoquesInsert()
        {
            try
            {
                var sql = "DROP TRIGGER IF EXISTS `tg_reserva_estoques_insert`";
                BaseModel.ExecutaQuery(sql, false);
                sql = @"CREATE TRIGGER `tg_reserva_estoques_insert` AFTER INSERT ON `reserva_estoques`
                FOR EACH ROW
                   BEGIN
                CALL proc_gerar_log_reserva_estoque(new.id, new.estoque_id, new.modulo_id, new.entidade_id, new.entidade_empresa_id, new.entidade_sequencial_id, null, new.quantidade, 'INSERT');
                END;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }

        public static void CriarViewReservaEstoque()
        {
            try
            {
                var sql = "DROP VIEW if exists vw_estoques_reservados";
                BaseModel.ExecutaQuery(sql, false);

                sql = @"	CREATE VIEW vw_estoques_reservados AS
	                                        SELECT a.es1_cod AS codigo_produto, a.es1_codbarra AS codigo_barras, a.es1_desc AS descricao_produto, b.es1_empresa AS empresa, b.quantidade_atual AS estoque_fiscal, SUM(c.quantidade) AS estoque_reservado, (b.quantidade_atual - SUM(c.quantidade)) AS estoque_disponivel, a.es1_familia AS codigo_familia, a.es1_departamento AS codigo_departamento, a.es1_secao AS codigo_secao, c.modulo_id, c.DATA, c.hora
	                                        FROM es1p a
	                                        INNER JOIN estoques b ON a.es1_cod = b.es1_cod
	                                        INNER JOIN reserva_estoques c ON c.estoque_id = b.id
	                                        LEFT JOIN st_familia d ON d.tab_cod = a.es1_familia
	                                        LEFT JOIN st_departamento e ON e.tab_cod = a.es1_departamento
	                                        LEFT JOIN st_secao f ON f.tab_cod = a.es1_secao
	                                        GROUP BY c.id;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }

        public static void CriarViewReservaEstoqueItem()
        {
            try
            {
                var sql = "DROP VIEW if EXISTS vw_estoques_reservados_itens";
                BaseModel.ExecutaQuery(sql, false);

                sql = @"CREATE VIEW vw_estoques_reservados_itens AS
	                                       SELECT a.es1_empresa,b.entidade_id cod_interno,a.es1_cod, c.descricao descricao_modulo, LPAD(b.entidade_sequencial_id,3,'0') cod_sequencial,b.quantidade, CONCAT(DATE_FORMAT(b.data,'%d/%m/%Y'),' ',b.hora) datahora_log
	                                       FROM estoques a
	                                       INNER JOIN reserva_estoques b ON a.id = b.estoque_id
	                                       INNER JOIN modulos c ON b.modulo_id = c.id;";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch
            {
                throw;
            }
        }

        public static void CriarProcedureScudraFormaPagamento()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_forma_pagamento`(  
                            IN `tab_cod_` INT,
	                        IN `tab_desc_` VARCHAR(255))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para forma de pagamento SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',tab_desc_,'""'),
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, tab_cod_, 0, @json, now(), 16);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerStTipoTituloUpdate()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_st_tipotitulo_update` AFTER UPDATE ON `st_tipotitulo` FOR EACH ROW BEGIN
	                    if (old.tab_desc <> new.tab_desc) then
		                    call proc_scudra_forma_pagamento(new.tab_cod, new.tab_desc);
	                    end if;
                    END");
        }

        public static void CriarTriggerStTipoTituloInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_st_tipotitulo_insert` AFTER INSERT ON `st_tipotitulo` FOR EACH ROW BEGIN
                        call proc_scudra_forma_pagamento(new.tab_cod, new.tab_desc);
                    END");
        }

        public static void CriarProcedureScudraSubsidio()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_subsidio`(
	                        IN `cm11_num_` INT,
	                        IN `cm11_empresa_` INT,
	                        IN `st_tipolancamento_` INT,
	                        IN `cg2_chave_` INT,
	                        IN `fn4_cod_` INT,
	                        IN `st_tipotitulo_` INT,
	                        IN `st_condicaonegociacao_` INT,
	                        IN `cg9_cod_` INT
                            )
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para comprador SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""responsibleId"":',	cg2_chave_,
                                   ',""buyerId"":', cg9_cod_,
                                   ',""launchTypeId"":', st_tipolancamento_,
                                   ',""formOfPaymentId"":', st_tipotitulo_,
                                   ',""paymentConditionId"":', fn4_cod_,
                                   ',""tradingConditionId"":', st_condicaonegociacao_,
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, CONCAT(cm11_num_,LPAD(cm11_empresa_,3,0)), 0, @json, now(), 13);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerCm11Ac1Update()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cm11_ac1_update` AFTER UPDATE ON `cm11_ac1` FOR EACH ROW BEGIN
		                        call proc_scudra_subsidio(new.cm11_num, new.cm11_empresa, new.st_tipolancamento, new.cg2_chave, new.fn4_cod, new.st_tipotitulo, new.st_condicaonegociacao, new.cg9_cod);
                             END");
        }

        public static void CriarTriggerCm11Ac1Insert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cm11_ac1_insert` AFTER INSERT ON `cm11_ac1` FOR EACH ROW BEGIN
                                call proc_scudra_subsidio(new.cm11_num, new.cm11_empresa, new.st_tipolancamento, new.cg2_chave, new.fn4_cod, new.st_tipotitulo, new.st_condicaonegociacao, new.cg9_cod);
                            END");
        }

        public static void CriarProcedureScudraCadastroCamposSubsidio()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_cadastro_campos_subsidio`(
	                        IN `tipo_` VARCHAR(50),
	                        IN `id_` INT,
                            IN `descricao_` VARCHAR(255))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para campos do subsídio SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""type"":',	concat('""',tipo_,'"",'),
                                   '""description"":',	concat('""',descricao_,'""'),
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, id_, 0, @json, now(), 12);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerScudraCamposSubsidio()
        {
            var tables = RecuperaTabelasSistemaScudra();
            foreach (dynamic table in tables)
            {
                bool existsTriggerCell = table.NomeTabela == "st_tipolancamento";
                var tempSql = @"CREATE TRIGGER `tg_{0}_update` AFTER UPDATE ON `{1}` FOR EACH ROW BEGIN
	                                {2}
		                                call proc_scudra_cadastro_campos_subsidio('{3}',new.tab_cod, new.tab_desc);
	                                {4}
                                END";
                BaseModel.ExecutaQuery(string.Format(tempSql, new object[] { table.NomeTabela, table.NomeTabela, existsTriggerCell ? "if (new.tab_valor = 1) then" : "", table.Tipo, existsTriggerCell ? "end if;" : "" }));
                tempSql = @"CREATE TRIGGER `tg_{0}_insert` AFTER INSERT ON `{1}` FOR EACH ROW BEGIN
                              {2}
                                  call proc_scudra_cadastro_campos_subsidio('{3}',new.tab_cod, new.tab_desc);
                              {4}
                          END";
                BaseModel.ExecutaQuery(string.Format(tempSql, new object[] { table.NomeTabela, table.NomeTabela, existsTriggerCell ? "if (new.tab_valor = 1) then" : "", table.Tipo, existsTriggerCell ? "end if;" : "" }));
            }
        }

        public static void CriarProcedureScudraContatoFornecedor()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_contato_fornecedor`(
	                        IN `cg2_chave_` INT,
	                        IN `cg2_contato_` VARCHAR(255),
                            IN `cg2_cpf_` VARCHAR(20),
                            IN `cg2_cod_` INT)
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para contato do fornecedor SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',cg2_contato_,'"",'),
                                   '""cpf"":',	concat('""',cg2_cpf_,'"",'),
                                   '""supplierId"":', cg2_cod_,
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, cg2_chave_, 0, @json, now(), 14);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerCg2TelUpdate()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cg2_tel_update` AFTER UPDATE ON `cg2_tel` FOR EACH ROW BEGIN
	                            if ((old.cg2_contato <> new.cg2_contato) or (old.cg2_cpf <> new.cg2_cpf)) then
		                            call proc_scudra_contato_fornecedor(new.cg2_chave, new.cg2_contato, new.cg2_cpf, new.cg2_cod);
	                            end if;
                            END");
        }

        public static void CriarTriggerCg2TelInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cg2_tel_insert` AFTER INSERT ON `cg2_tel` FOR EACH ROW BEGIN
                                call proc_scudra_contato_fornecedor(new.cg2_chave, new.cg2_contato, new.cg2_cpf, new.cg2_cod);
                            END");
        }

        public static void CriarProcedureScudraComprador()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_comprador`(
	                        IN `cg9_cod_` INT,                            
	                        IN `cg9_nome_` VARCHAR(255),
                            IN `cg9_replac_` INT)
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para comprador SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',cg9_nome_,'"",'),            
                                   '""legal_representative"":',	if(cg9_replac_ = 1, 'true', 'false'),    
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, cg9_cod_, 0, @json, now(), 2);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerCg9Update()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cg9_update` AFTER UPDATE ON `cg9` FOR EACH ROW BEGIN
	                    if ((old.cg9_nome <> new.cg9_nome) or (old.cg9_replac <> new.cg9_replac)) then
		                    call proc_scudra_comprador(new.cg9_cod, new.cg9_nome, new.cg9_replac);
	                    end if;
                    END");
        }

        public static void CriarTriggerCg9Insert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cg9_insert` AFTER INSERT ON `cg9` FOR EACH ROW BEGIN
                        call proc_scudra_comprador(new.cg9_cod, new.cg9_nome, new.cg9_replac);
                    END");
        }

        public static void CriarProcedureScudraFamilia()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_familia`(
                            IN `tab_cod_` INT,
	                        IN `tab_desc_` VARCHAR(255),
	                        IN `tab_valor_` DECIMAL(16,3))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para familia SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',tab_desc_,'"",'),
                                   '""allowed_markup"":',tab_valor_,
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, tab_cod_, 0, @json, now(), 3);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerStFamiliaUpdate()
        {
            var sql = "DROP TRIGGER if exists tg_st_familia_update";
            BaseModel.ExecutaQuery(sql, false);
            var usaSCUDRA = UsaScudra();
            var usaWmsQuebec = UsaWmsQuebec();
            var sqlScudra = string.Empty;
            var sqlQuebec = string.Empty;
            if (usaSCUDRA)
            {
                sqlScudra = @"if (old.tab_desc <> new.tab_desc) or (old.tab_valor <> new.tab_valor) then
                        call proc_scudra_familia(new.tab_cod, new.tab_desc, new.tab_valor);
                      end if;";
            }

            if (usaWmsQuebec)
            {
                sqlQuebec = @"#----------Intergração com WMS Quebec------------------------------------------
                    set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);
                     if @Wms_exteno =1 then
                         if (new.tab_cod<>old.tab_cod) or (new.tab_desc<>old.tab_desc) then
                             call quebec_wms_sp_logs(CONCAT(new.tab_cod,';',new.tab_desc,';',''), 'update','classe'); 
                         end if;
                     end if;
                     #-----------Fim--------------------------------------------------------------";
            }
            if (!usaWmsQuebec && !usaSCUDRA)
            {
                return;
            }
            sql = @"CREATE TRIGGER `tg_st_familia_update` AFTER UPDATE ON `st_familia` FOR EACH ROW BEGIN
                        " + sqlScudra + @"
                        " + sqlQuebec + @"
                    END";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerStFamiliaInsert()
        {
            var sql = "DROP TRIGGER if exists tg_st_familia_insert";
            BaseModel.ExecutaQuery(sql, false);
            var usaSCUDRA = UsaScudra();
            var usaWmsQuebec = UsaWmsQuebec();
            var sqlScudra = string.Empty;
            var sqlQuebec = string.Empty;
            if (usaSCUDRA)
            {
                sqlScudra = @"call proc_scudra_familia(new.tab_cod, new.tab_desc, new.tab_valor);";
            }

            if (usaWmsQuebec)
            {
                sqlQuebec = @"#----------Intergração com WMS Quebec-----------------------------------------
                set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);
                if @Wms_exteno =1 then
                    call quebec_wms_sp_logs(CONCAT(new.tab_cod,';',new.tab_desc,';',''), 'insert', 'classe'); 
                end if ;
                #---------Fim------------------------------------------------------------------";
            }
            if (!usaWmsQuebec && !usaSCUDRA)
            {
                return;
            }
            sql = @"CREATE TRIGGER `tg_st_familia_insert` AFTER INSERT ON `st_familia` FOR EACH ROW BEGIN
                        " + sqlScudra + @"
                        " + sqlQuebec + @"
                    END";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerStFamiliaDelete()
        {
            var sql = "DROP TRIGGER if exists tg_st_familia_delete";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = "CREATE TRIGGER tg_st_familia_delete AFTER delete ON st_familia FOR EACH ROW BEGIN\r\n                    #----------Intergração com WMS Quebec------------------------------------\r\n                    set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);\r\n                    if @Wms_exteno =1 then\r\n                        call quebec_wms_sp_logs(CONCAT(old.tab_cod,';',old.tab_desc,';',''), 'delete','classe'); \r\n                    end if; \r\n                    #----------Fim------------------------------------------------------------\r\n                END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarProcedureScudraDepartamento()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_departamento`(
                            IN `tab_cod_` INT,
	                        IN `tab_desc_` VARCHAR(255),
	                        IN `valor_margem_` DECIMAL(16,3))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para departamento SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',tab_desc_,'"",'),
                                   '""allowed_markup"":',valor_margem_,
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, tab_cod_, 0, @json, now(), 4);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerStDepartamentoUpdate()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_st_departamento_update` AFTER UPDATE ON `st_departamento` FOR EACH ROW BEGIN
	                    if (old.tab_desc <> new.tab_desc) or (old.valor_margem <> new.valor_margem) then
		                    call proc_scudra_departamento(new.tab_cod, new.tab_desc, new.valor_margem);
	                    end if;
                    END");
        }

        public static void CriarTriggerStDepartamentoInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_st_departamento_insert` AFTER INSERT ON `st_departamento` FOR EACH ROW BEGIN
                        call proc_scudra_departamento(new.tab_cod, new.tab_desc, new.valor_margem);
                    END");
        }

        public static void CriarProcedureScudraSecao()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_secao`(
                            IN `tab_cod_` INT,
	                        IN `tab_desc_` VARCHAR(255),
	                        IN `valor_margem_` DECIMAL(16,3))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para Seção SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',tab_desc_,'"",'),
                                   '""allowed_markup"":',valor_margem_,
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, tab_cod_, 0, @json, now(), 5);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerStSecaoUpdate()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_st_secao_update` AFTER UPDATE ON `st_secao` FOR EACH ROW BEGIN
	                    if (old.tab_desc <> new.tab_desc) or (old.valor_margem <> new.valor_margem) then
		                    call proc_scudra_secao(new.tab_cod, new.tab_desc, new.valor_margem);
	                    end if;
                    END");
        }

        public static void CriarTriggerStSecaoInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_st_secao_insert` AFTER INSERT ON `st_secao` FOR EACH ROW BEGIN
                        call proc_scudra_secao(new.tab_cod, new.tab_desc, new.valor_margem);
                    END");
        }

        public static void CriarProcedureScudraEmpresa()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_empresa`(
                            IN `emp_codigo_` INT,
	                        IN `emp_endereco_` VARCHAR(50),
                            IN `emp_numero_` VARCHAR(6),
                            IN `emp_bairro_` VARCHAR(40),
                            IN `emp_complemento_` VARCHAR(25),
	                        IN `emp_cidade_` VARCHAR(40),
                            IN `emp_cgc_` VARCHAR(20),
                            IN `emp_centdist_` INT,
                            IN `emp_razao_` VARCHAR(50),	                        
	                        IN `emp_uf_` VARCHAR(2))	                        
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para empresa SCUDRA'
                        BEGIN 
                           SET @codigo_fornecedor=(select cg2_cod from cg2 where cg2_cgc = emp_cgc_ limit 1);
                           SET @json=(concat(
                                '{',
                                   '""address"":',
                                        '""{',
                                           '\\""street\\"":',	concat('\\""',if(emp_endereco_ is null, '', emp_endereco_),'\\"",'),            
                                           '\\""number\\"":',	concat('\\""',if(emp_numero_ is null, '', emp_numero_),'\\"",'),
                                           '\\""neigthborhood\\"":',	concat('\\""',if(emp_bairro_ is null, '', emp_bairro_),'\\"",'),
                                           '\\""complement\\"":',	concat('\\""',if(emp_complemento_ is null, '', emp_complemento_),'\\""'),
                                        '}"",'
                                   '""city"":',	concat('""',if(emp_cidade_ is null, '', emp_cidade_),'"",'),            
                                   '""cnpj"":',	concat('""',if(emp_cgc_ is null, '', emp_cgc_),'"",'),            
                                   '""name"":',	concat('""',if(emp_razao_ is null, '', emp_razao_),'"",'),            
                                   if(@codigo_fornecedor is null, '', concat('""supplier_id"":', @codigo_fornecedor, ',')),        
                                   '""state"":',	concat('""',if(emp_uf_ is null, '', emp_uf_),'""'),          
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, emp_codigo_, 0, @json, now(), 6);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerEmpresaUpdate()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_empresa_update` AFTER UPDATE ON `empresa` FOR EACH ROW BEGIN	                    
                        set @mudou_endereco = (new.Emp_Endereco <> old.Emp_Endereco);
                        set @mudou_numero = (new.Emp_Numero <> old.Emp_Numero);
                        set @mudou_bairro = (new.Emp_Bairro <> old.Emp_Bairro);
                        set @mudou_cidade = (new.Emp_Cidade <> old.Emp_Cidade);
                        set @mudou_complemento = (new.Emp_Complemento <> old.Emp_Complemento);
                        set @mudou_uf = (new.Emp_UF <> old.Emp_UF);
                        set @mudou_cnpj = (new.Emp_CGC <> old.Emp_CGC);
                        set @mudou_cd = (new.emp_centdist <> old.emp_centdist);
                        set @mudou_razao = (new.Emp_Razao <> old.Emp_Razao);                      
                        if (@mudou_endereco or @mudou_numero or @mudou_bairro or @mudou_cidade or @mudou_complemento or @mudou_uf or @mudou_cnpj or @mudou_cd or @mudou_razao) then
                            call proc_scudra_empresa(new.emp_codigo, new.emp_endereco, new.emp_numero, new.emp_bairro, new.emp_complemento, new.emp_cidade, new.emp_cgc, new.emp_centdist, new.emp_razao, new.emp_uf);    
                        end if;		                
                    END", true);
        }

        public static void CriarTriggerEmpresaInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_empresa_insert` AFTER INSERT ON `empresa` FOR EACH ROW BEGIN
                        call proc_scudra_empresa(new.emp_codigo, new.emp_endereco, new.emp_numero, new.emp_bairro, new.emp_complemento, new.emp_cidade, new.emp_cgc, new.emp_centdist, new.emp_razao, new.emp_uf);
                    END");
        }

        public static void CriarProcedureScudraCondicaoPagamento()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_condicao_pagamento`(
	                        IN `fn4_cod_` INT,                            
	                        IN `fn4_desc_` VARCHAR(50),
                            IN `fn4_acordo_` INT)
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para Condição de Pagamento SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""description"":', concat('""',fn4_desc_,'"",'),            
                                   '""isAgreementField"":',	if(fn4_acordo_=1,'true','false'),            
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, fn4_cod_, 0, @json, now(), 7);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerFn4Update()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_fn4_update` AFTER UPDATE ON `fn4` FOR EACH ROW BEGIN
	                    if ((old.fn4_desc <> new.fn4_desc) or (old.fn4_acordo <> new.fn4_acordo)) then
		                    call proc_scudra_condicao_pagamento(new.fn4_cod, new.fn4_desc, new.fn4_acordo);
	                    end if;
                    END");
        }

        public static void CriarTriggerFn4Insert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_fn4_insert` AFTER INSERT ON `fn4` FOR EACH ROW BEGIN
                        call proc_scudra_condicao_pagamento(new.fn4_cod, new.fn4_desc, new.fn4_acordo);
                    END");
        }

        public static void CriarProcedureScudraFornecedor()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_fornecedor`(
	                        IN `cg2_cod_` INT,
	                        IN `cg2_nome_` VARCHAR(255),
                            IN `cg2_cgc_` VARCHAR(20))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para comprador SCUDRA'
                        BEGIN 
                           SET @json=(concat(
                                '{',
                                   '""name"":',	concat('""',cg2_nome_,'"",'),
                                   '""cnpj"":',	concat('""',cg2_cgc_,'""'),
                                '}'));
                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, cg2_cod_, 0, @json, now(), 8);
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerCg2Update()
        {
            var sql = "DROP TRIGGER IF EXISTS tg_cg2_update";
            BaseModel.ExecutaQuery(sql, false);
            var usaWmsQuebec = UsaWmsQuebec();
            var usaScudra = UsaScudra();
            var sqlWmsQuebec = string.Empty;
            var sqlScudra = string.Empty;

            if (usaWmsQuebec)
            {
                sqlWmsQuebec = @"set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);
                    if @Wms_exteno =1 then
                        if (new.cg2_cod<>new.cg2_cod) or (new.cg2_cgc<>old.cg2_cgc) or (new.cg2_cpf<>old.cg2_cpf) or (new.cg2_inscestad<>old.cg2_inscestad) or (new.cg2_nome<>old.cg2_nome) then
                            call quebec_wms_sp_logs(CONCAT(new.cg2_cod,';', if(new.cg2_cgc='',new.cg2_cpf, new.cg2_cgc),';', new.cg2_inscestad,';',new.cg2_nome), 'update','fornecedor'); 
                        end if; 
                    end if;";
            }

            if (usaScudra)
            {
                sqlScudra = @"if (old.cg2_nome <> new.cg2_nome) or (old.cg2_cgc <> new.cg2_cgc) or (old.cg2_cpf <> new.cg2_cpf) then
                        if (new.cg2_tipopessoa = 'J') then
		                    call proc_scudra_fornecedor(new.cg2_cod, new.cg2_nome, new.cg2_cgc);
                        else
                            call proc_scudra_fornecedor(new.cg2_cod, new.cg2_nome, new.cg2_cpf);
                        end if;
	                end if;";
            }
            if (!usaScudra && !usaWmsQuebec)
            {
                return;
            }
            sql = @"CREATE TRIGGER `tg_cg2_update` AFTER UPDATE ON `cg2` FOR EACH ROW BEGIN       
                                        " + sqlWmsQuebec + @"
                                        " + sqlScudra + @"
                                        END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCg2Insert()
        {
            var sql = "DROP TRIGGER IF EXISTS tg_cg2_insert";
            BaseModel.ExecutaQuery(sql, false);
            var usaWmsQuebec = UsaWmsQuebec();
            var usaScudra = UsaScudra();
            var sqlWmsQuebec = string.Empty;
            var sqlScudra = string.Empty;
            if (usaWmsQuebec)
            {
                sqlWmsQuebec = @"#----------Intergração com WMS Quebec------------------------------------
                    set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);
                    if @Wms_exteno =1 then
                        call quebec_wms_sp_logs(CONCAT(new.cg2_cod,';', if(new.cg2_cgc='',new.cg2_cpf, new.cg2_cgc),';', new.cg2_inscestad,';',new.cg2_nome), 'insert','fornecedor');   
                    end if;
                    #----------Fim------------------------------------------------------------";
            }
            if (usaScudra)
            {
                sqlScudra = @"if (new.cg2_tipopessoa = 'J') then
		                    call proc_scudra_fornecedor(new.cg2_cod, new.cg2_nome, new.cg2_cgc);
                        else
                            call proc_scudra_fornecedor(new.cg2_cod, new.cg2_nome, new.cg2_cpf);
                        end if;";
            }
            if (!usaScudra && !usaWmsQuebec)
            {
                return;
            }
            sql = @"CREATE TRIGGER `tg_cg2_insert` AFTER INSERT ON `cg2` FOR EACH ROW BEGIN       
                                        " + sqlWmsQuebec + @"
                                        " + sqlScudra + @"
                                        END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCg2Delete()
        {
            var sql = "DROP TRIGGER IF EXISTS tg_cg2_delete";
            BaseModel.ExecutaQuery(sql, false);

            var usaWmsQuebec = UsaWmsQuebec();
            var sqlWmsQuebec = string.Empty;
            if (usaWmsQuebec)
            {
                sqlWmsQuebec = @" #----------Intergração com WMS Quebec------------------------------------
                     set @Wms_exteno=(select if(count(p.pr_valor)>0,1,0) from parametro p where p.pr_chave = 'wms_integracao_externa' and p.controle = 0 and pr_valor = 1);
                     if @Wms_exteno =1 then
                         call quebec_wms_sp_logs(CONCAT(old.cg2_cod,';', if(old.cg2_cgc='',old.cg2_cpf,old.cg2_cgc),';', old.cg2_inscestad,';',old.cg2_nome), 'delete','fornecedor'); 
                     end if;
                    #----------Fim----------------------------------------------------------- ";
            }
            if (!usaWmsQuebec)
            {
                return;
            }
            sql = @"CREATE TRIGGER `tg_cg2_delete` AFTER DELETE ON `cg2` FOR EACH ROW BEGIN       
                                        " + sqlWmsQuebec + @"
                                        END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerEs1wUpdate()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_es1w_update` AFTER UPDATE ON `es1w` FOR EACH ROW BEGIN
	                    if (old.es1_altura <> new.es1_altura) or (old.es1_largura <> new.es1_largura) or (old.es1_profundidade <> new.es1_profundidade) then
		                    call proc_scudra_produto_inserir_atualizar(new.es1_cod, 1);
	                    end if;
                    END");
        }

        public static void CriarTriggerEs1wInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_es1w_insert` AFTER INSERT ON `es1w` FOR EACH ROW BEGIN
                        call proc_scudra_produto_inserir_atualizar(new.es1_cod, 1);
                    END");
        }

        public static void CriarTriggerEs1aInsert()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_es1a_insert` AFTER INSERT ON `es1a` FOR EACH ROW BEGIN
                        call proc_scudra_produto_inserir_atualizar(new.es1_cod, 1);
                    END");
        }

        public static void CriarProcedureScudraInativarProduto()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_produto_inativar`(
                                    IN `es1_codbarra_` VARCHAR(20),
	                                IN `es1_cod_` INT,
	                                IN `es1_desc_` VARCHAR(255)            
                                )
                                LANGUAGE SQL
                                NOT DETERMINISTIC
                                CONTAINS SQL
                                SQL SECURITY DEFINER
                                COMMENT 'Inativa produto na SCUDRA'
                                BEGIN 
                                SET @JSON = (CONCAT('{""barcodes"":[""', es1_codbarra_, '""],""is_active"":false,""name"": ""', es1_desc_, '""}'));
                                    if (@JSON <> '') then
                                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, es1_cod_, 1, @json, NOW(), 1);
                                    end if;
                                end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarProcedureScudraStatusProduto()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_produto_status`(
                                    IN `es1_cod_` INT,
	                                IN `es1_empresa_` INT,
	                                IN `es1_ativo_` INT,            
                                    IN `es1_suspenso_` INT
                                )
                                LANGUAGE SQL
                                NOT DETERMINISTIC
                                CONTAINS SQL
                                SQL SECURITY DEFINER
                                COMMENT 'Atualizar status dos produtos Scudra'
                                BEGIN 
                                SET @JSON = (CONCAT('{', '""storeid"":', es1_empresa_, ',""active"":', if(es1_ativo_ = 1, 'true', 'false'), ',""suspended"":', if(es1_suspenso_ = 1, 'true', 'false'),  '}'));
                                    if (@JSON <> '') then
                                        insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, es1_cod_, es1_empresa_, @json, NOW(), 15);
                                    end if;
                                end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarProcedureScudraPedidoCompra()
        {
            try
            {
                var sql = @"CREATE PROCEDURE `proc_scudra_pedido_compra`(
	                        IN `cm11_num_` INT,
	                        IN `cm11_empresa_` INT,
                            IN `status_` VARCHAR (20))
                        LANGUAGE SQL
                        NOT DETERMINISTIC
                        CONTAINS SQL
                        SQL SECURITY DEFINER
                        COMMENT 'Cria registro de integração para pedido de compra SCUDRA'
                        BEGIN 
                        SET SESSION group_concat_max_len = 10000000;
                        SET @json=(SELECT CAST(CONCAT(
                        '{
                            ""created_by"":""',if(b.id is NULL, 'partner', 'scudra'),'"",
                            ',if (e.cmd_dtent is null, '', concat('""delivery_date"":""',a.CM11_DTENTREGA,'"",')),'
                            ""expected_delivery_date"":""',a.CM11_DTENTREGA,'"",
                            ""freightage_cost"":', a.cm11_frete,',
                            ""freightage_type"":""',if(a.cm11_tipofrete = 0, 'sender', if(a.cm11_tipofrete = 1, 'recipient', if(a.cm11_tipofrete = 2, 'third_party', 'not_specified'))),
                            if (d.dtemissao IS NULL, '"",', CONCAT('"",""invoice_date"":""', d.dtemissao, '"",')),'
                            ""items"": [
  				                            ',GROUP_CONCAT('{
					                        ""packaging_format"":""',c.cm11_umcompra,'"",
					                        ""packaging_size"":',c.cm11_emb,',
					                        ""quant"":',c.cm11_quant,',',
					                        if(d.quant IS NULL, CONCAT('""quant_fulfilled"":', 0, ','), CONCAT('""quant_fulfilled"":', d.quant, ',')),				
                                            if(e.cmd_controle <> 1 or d.quant is null, CONCAT('""quant_delivered"":', 0, ','), CONCAT('""quant_delivered"":', d.quant, ',')),'					
					                        ""sellin_price"":',c.cm11_prcompra,',
					                        ""sku"":',c.es1_cod,'}'),'],
                            ""order_date"":""', a.cm11_data,'""',
                            if(b.id IS NULL, CONCAT(',""order_id"":',  a.cm11_num,LPAD(a.cm11_empresa,3,0),','), ','),'
                            ""recipient_id"":', a.cm11_empresa,',
                            ""recipient_type"":""store"",',
                            if(b.id IS NOT NULL, CONCAT('""scudra_order_id"":', b.id_pedido_scudra,','), ''),'
                            ""supplier_id"":', a.cg2_cod,',
                            ""supplier_type"":""supplier""',
                            if(status_ = '', '', concat(',""status"":""', status_,'""')),'}') AS CHAR) AS JSON 
                        FROM cm11 a
                        LEFT JOIN scudra_pedido_de_compra b ON a.CM11_NUM = b.id_pedido_dorvatro AND a.cm11_empresa = b.id_empresa_pedido_dorvatro
                        INNER JOIN (select es1_cod, cm11_item, cm11_empresa, cm11_num, cm11_prcompra, sum(cm11_quant) as cm11_quant, cm11_emb, cm11_umcompra from cm11a where cm11_num = cm11_num_ and cm11_empresa = cm11_empresa_ group by es1_cod) c ON c.cm11_num = a.cm11_num AND a.cm11_empresa = c.cm11_empresa                        
                        LEFT JOIN (select num_cmd_fa7, modelo, serie, cod_clie_forne, cm11_num, empresa, es1_cod, item, dtemissao, sum(quant) as quant from cm11_cmd_fa7 a where a.cm11_num = cm11_num_ and a.empresa  = cm11_empresa_ group by cm11_num, empresa, es1_cod) d ON d.cm11_num = c.cm11_num AND d.empresa = c.cm11_empresa AND d.es1_cod = c.ES1_COD AND d.item = c.cm11_item
                        LEFT JOIN cmd e ON e.cmd_num = d.num_cmd_fa7 and e.cmd_empresa = d.empresa and e.cmd_serie = d.serie and e.cmd_modelo = d.modelo and e.cg2_cod = d.cod_clie_forne and e.cmd_emissao = d.dtemissao
                        WHERE A.CM11_NUM = cm11_num_ AND a.cm11_empresa = cm11_empresa_);
                        if(@json is not null) then
                            insert into scudra_logs(operacao, entidade_codigo, entidade_empresa, json, data_hora_integracao, entidade) values(2, cm11_num_, cm11_empresa_, @json, now(), 11);
                        end if;
                        end";
                BaseModel.ExecutaQuery(sql, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarTriggerCm11Update()
        {
            BaseModel.ExecutaQuery(@"CREATE TRIGGER `tg_cm11_update` AFTER UPDATE ON `cm11` FOR EACH ROW BEGIN
	                    if (old.cm11_controle <> 1 and new.cm11_controle = 1) or (old.cmd_num <> 'Baixado' and new.cmd_num = 'Baixado') then                            
		                    call proc_scudra_pedido_compra(new.cm11_num, new.cm11_empresa, if(new.cmd_num = 'Baixado', 'expired', ''));                           
	                    end if;
                    END");
        }

        public static void CriarTriggerCmdDelete()
        {
            var sql = "DROP TRIGGER IF EXISTS tg_cmd_delete;";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = @" CREATE TRIGGER tg_cmd_delete BEFORE delete ON cmd FOR EACH ROW BEGIN
                #----------Intergração com WMS Quebec-----------------------------------------
                set @Wms_exteno=(select p.pr_valor from parametro p where p.pr_chave = 'wms_integracao_externa' and pr_valor='1' and controle=0);
                set @Cmd_Num=(select c.cmd_num from cmd c left join recebimento_itens ri on ri.cmd_num = c.cmd_num and ri.cmd_empresa = c.cmd_empresa and ri.cmd_serie = c.cmd_serie and ri.cmd_modelo = c.cmd_modelo and ri.cmd_emissao = c.cmd_emissao where instr((select concat(',',pr_valor,',') from parametro where pr_chave = 'TIPODOCUMENTO_INTEGRA_QUEBEC' and controle = 0),concat(',',cast(c.cmd_tipo as unsigned int), ',')) > 0 and cmd_pendentereceb = 9 and ri.cmd_num is null and c.cmd_num=old.cmd_num and c.cmd_empresa=old.cmd_empresa limit 1);
                if (@Wms_exteno =1) and (@cmd_num is not null) then
                    call quebec_wms_sp_logs(CONCAT(old.cg2_cod,';',old.cmd_num,';',old.cmd_serie,';',old.cmd_emissao), 'delete', 'nota_fiscal_entrada'); 
                end if ;
                #---------Fim------------------------------------------------------------------
             END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCmdInsert()
        {
            var sql = "DROP TRIGGER IF EXISTS tg_cmd_insert;";
            BaseModel.ExecutaQuery(sql, false);
            if (!UsaWmsQuebec())
            {
                return;
            }
            sql = "CREATE TRIGGER tg_cmd_insert AFTER insert ON cmd FOR EACH ROW BEGIN\r\n                    #----------Intergração com WMS Quebec-----------------------------------------\r\n                    set @Wms_exteno=(select p.pr_valor from parametro p where p.pr_chave = 'wms_integracao_externa' and pr_valor='1' and controle=0);\r\n                    set @Cmd_Num=(select c.cmd_num from cmd c left join recebimento_itens ri on ri.cmd_num = c.cmd_num and ri.cmd_empresa = c.cmd_empresa and ri.cmd_serie = c.cmd_serie and ri.cmd_modelo = c.cmd_modelo and ri.cmd_emissao = c.cmd_emissao where instr((select concat(',',pr_valor,',') from parametro where pr_chave = 'TIPODOCUMENTO_INTEGRA_QUEBEC' and controle = 0),concat(',',cast(c.cmd_tipo as unsigned int), ',')) > 0 and cmd_pendentereceb = 9 and c.cmd_controle = 4 and ri.cmd_num is null and c.cmd_num=new.cmd_num and c.cmd_empresa=new.cmd_empresa limit 1);\r\n                    if (@Wms_exteno =1) and (@cmd_num is not null) then\r\n                        call quebec_wms_sp_logs(CONCAT(new.cmd_num,';',new.cmd_serie,';',new.cmd_modelo,';',new.cg2_cod,';',new.cmd_emissao), 'insert', 'nota_fiscal_entrada'); \r\n                    end if ;\r\n                    #---------Fim------------------------------------------------------------------\r\n                 END;";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarTriggerCmdUpdate()
        {
            var sql = "DROP TRIGGER IF EXISTS tg_cmd_update;";
            BaseModel.ExecutaQuery(sql, false);
            var usaScudra = UsaScudra();
            var usaWmsQuebec = UsaWmsQuebec();
            var sqlScudra = string.Empty;
            var sqlWmsQuebec = string.Empty;
            if (usaScudra)
            {
                sqlScudra = @"DECLARE cm11_num_ INT;
                        DECLARE cm11_empresa_ INT;
                        DECLARE fim_do_cursor INT DEFAULT  0;
                        DECLARE cmd_cursor CURSOR FOR
   	                    SELECT cm11_num, empresa 
		                    FROM cm11_cmd_fa7 
		                    WHERE serie = new.cmd_serie and modelo = new.cmd_modelo AND empresa = new.cmd_empresa AND cod_clie_forne = new.cg2_cod AND num_cmd_fa7 = new.cmd_num AND dtemissao = new.cmd_emissao AND tipo_e_s = 'E'
                            GROUP BY cm11_num, empresa;
	                    DECLARE CONTINUE HANDLER FOR NOT FOUND SET fim_do_cursor=1;

                        if (old.cmd_controle <> new.cmd_controle and (new.cmd_controle = 1 OR new.cmd_controle = 4)) then	
                            OPEN cmd_cursor;
		                        cmd_loop: LOOP 
	                            FETCH cmd_cursor into cm11_num_, cm11_empresa_;
	
	                            IF fim_do_cursor=1 THEN
	                                LEAVE cmd_loop;
	                            END IF;
	
	                            CALL proc_scudra_pedido_compra(cm11_num_, cm11_empresa_, '');  
                            END LOOP cmd_loop;
  	                        CLOSE cmd_cursor;
	                    END IF;";
            }
            if (usaWmsQuebec)
            {
                sqlWmsQuebec = @"#----------Intergração com WMS Quebec-----------------------------------------
    set @Wms_exteno=(select p.pr_valor from parametro p where p.pr_chave = 'wms_integracao_externa' and pr_valor='1' and controle=0);
    set @Cmd_Num=(select c.cmd_num from cmd c left join recebimento_itens ri on ri.cmd_num = c.cmd_num and ri.cmd_empresa = c.cmd_empresa and ri.cmd_serie = c.cmd_serie and ri.cmd_modelo = c.cmd_modelo and ri.cmd_emissao = c.cmd_emissao where instr((select concat(',',pr_valor,',') from parametro where pr_chave = 'TIPODOCUMENTO_INTEGRA_QUEBEC' and controle = 0),concat(',',cast(c.cmd_tipo as unsigned int), ',')) > 0 and cmd_pendentereceb = 9 and c.cmd_controle = 4 and ri.cmd_num is null and c.cmd_num=new.cmd_num and c.cmd_empresa=new.cmd_empresa limit 1);
    if (@Wms_exteno =1) and (@cmd_num is not null) then
            call quebec_wms_sp_logs(CONCAT(new.cmd_num,';',new.cmd_serie,';',new.cmd_modelo,';',new.cg2_cod,';',new.cmd_emissao), 'insert', 'nota_fiscal_entrada'); 
    end if ;
    #---------Fim------------------------------------------------------------------";
            }
            if (!usaWmsQuebec && !usaScudra)
            {
                return;
            }
            sql = @"CREATE TRIGGER `tg_cmd_update` AFTER UPDATE ON `cmd` FOR EACH ROW BEGIN
                        " + sqlScudra + @"
                        " + sqlWmsQuebec + @"
                    END";
            BaseModel.ExecutaQuery(sql, false);
        }

        public static void CriarProcedureSiteMercadoProduto()
        {
            try
            {
                var sql = "DROP PROCEDURE IF EXISTS proc_site_mercado_produto;";
                BaseModel.ExecutaQuery(sql, false);
                if (UsaSiteMercado())
                {
                    sql = @"CREATE PROCEDURE `proc_site_mercado_produto`(
                                    IN `es1_cod_` INT,
	                                IN `es1_empresa_` INT
	                                
                                )
                                LANGUAGE SQL
                                NOT DETERMINISTIC
                                CONTAINS SQL
                                SQL SECURITY DEFINER
                                COMMENT 'Integração de Produtos Site Mercado'
                                BEGIN 
	                                SET @codigo_empresa = (SELECT filial FROM integracao WHERE nome_integracao = 'SM' AND habilitado = 1 AND CLIENT_id <> '' AND client_secret <> '' AND filial IN (es1_empresa_) LIMIT 1);                                
                                    if (ISNULL(@codigo_empresa) = 0) then
                                        replace into integracao_sitemercado_produtointegracao(es1_cod, es1_empresa) values(es1_cod_, es1_empresa_);
                                    end if;
                                end";
                    BaseModel.ExecutaQuery(sql, false);
                }
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void ApagarTriggersProceduresScudra()
        {
            try
            {
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_comprador;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cg9_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cg9_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_familia;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_departamento;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_st_departamento_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_st_departamento_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_secao;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_st_secao_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_st_secao_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_empresa;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_empresa_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_empresa_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_condicao_pagamento;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_fn4_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_fn4_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_fornecedor;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_es1w_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_es1w_insert;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_es1a_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_produto_inserir_atualizar;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_produto_inativar;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_produto_status;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_pedido_compra;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cm11_update;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_cadastro_campos_subsidio;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_contato_fornecedor;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cg2_tel_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cg2_tel_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_subsidio;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cm11_ac1_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_cm11_ac1_insert;");
                var tables = RecuperaTabelasSistemaScudra();
                foreach (dynamic table in tables)
                {
                    BaseModel.ExecutaQuery(string.Format("DROP TRIGGER IF EXISTS tg_{0}_update;", table.NomeTabela));
                    BaseModel.ExecutaQuery(string.Format("DROP TRIGGER IF EXISTS tg_{0}_insert;", table.NomeTabela));
                }
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_st_tipotitulo_update;");
                BaseModel.ExecutaQuery("DROP TRIGGER IF EXISTS tg_st_tipotitulo_insert;");
                BaseModel.ExecutaQuery("DROP PROCEDURE IF EXISTS proc_scudra_forma_pagamento;");
            }
            catch (Exception)
            {

                throw;
            }
        }

        private static object[] RecuperaTabelasSistemaScudra()
        {
            try
            {
                object[] tables = { new
                {
	                Tipo = "negotiation_condition",
	                NomeTabela = "st_condicaonegociacao"
                }, new
                {
	                Tipo = "launch_type",
	                NomeTabela = "st_tipolancamento"
                } };
                return tables;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static string EscaparTextoSql(string valor)
        {
            return valor == null ? null : valor.Replace("\\", "\\\\").Replace("'", "''");
        }

        public static void CriarUserSMARTMOB_Napp(string nomeUsuario, string senhaUsuario)
        {
            try
            {
                var usuarioSql = EscaparTextoSql(nomeUsuario);
                var senhaSql = EscaparTextoSql(senhaUsuario);
                for(int z = 0; z < 2; z++)
                {
                    var hosts = z == 0 ? "%" : "localhost";
                    var schema = Ini.NomeBanco;
                    if (!Helper.UsuarioExisteBanco(nomeUsuario, hosts))
                    {
                        BaseModel.ExecutaQuery("create user '" + usuarioSql + "'@'" + hosts + "' identified by '" + senhaSql + "'", false);
                        // Dar permissões de funções, procedures das procedures para o usuário
                        BaseModel.ExecutaQuery("grant usage on *.* to '" + usuarioSql + "'@'" + hosts + "'", false);
                    }

                    if(nomeUsuario == "SmartMob")
                    {
                        BaseModel.ExecutaQuery("grant execute on procedure " + schema + ".`sm_Proc_Atualiza_Resumo_Vendas_Finalizadora` to '" + usuarioSql + "'@'" + hosts + "'", false);
                        BaseModel.ExecutaQuery("grant execute on procedure " + schema + ".`sm_Proc_Atualiza_Resumo_Vendas_Produtos` to '" + usuarioSql + "'@'" + hosts + "';", false);
                        BaseModel.ExecutaQuery("grant execute on procedure " + schema + ".`sm_Proc_Atualiza_Resumo_Vendas_Produtos_Cancelados` to '" + usuarioSql + "'@'" + hosts + "';", false);
                        BaseModel.ExecutaQuery("grant execute on procedure " + schema + ".`sm_Proc_Executa_Rotinas_SmartMob` to '" + usuarioSql + "'@'" + hosts + "';", false);
                        // Dar Select na view do usuário
                        BaseModel.ExecutaQuery("grant select on table " + schema + ".sm_view_usuarios to '" + usuarioSql + "'@'" + hosts + "'", false);
                    }
                    else
                    {
                        BaseModel.ExecutaQuery("grant execute on procedure " + schema + ".`sm_Proc_Executa_Rotinas_Napp` to '" + usuarioSql + "'@'" + hosts + "';", false);
                        if(DBHelper.TabelaExistente(string.Format("{0}.{1}", schema, "sm_view_vendasNapp")))
                        {
                            BaseModel.ExecutaQuery("grant select on table " + schema + ".sm_view_vendasNapp to '" + usuarioSql + "'@'" + hosts + "'", false);
                        }
                    }
                }
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void ApagarTriggersProceduresSMARTMOB()
        {
        }

        public static void CriarProcedureSmartMobAtuaResVendaFinalizadoras()
        {
            try
            {
                BaseModel.ExecutaQuery(@"CREATE PROCEDURE sm_Proc_Atualiza_Resumo_Vendas_Finalizadora(IN `sDataRef` VARCHAR(10)) BEGIN 
                        DECLARE finished INTEGER DEFAULT 0;
                        DECLARE sAno Varchar(2) DEFAULT right(year(sDataRef),2);
                        DECLARE sMes Varchar(2) DEFAULT lpad(month(sDataRef),2,'0');
                        DECLARE sDataInicio Varchar(10) DEFAULT date(DATE_ADD(sDataRef,INTERVAL (select if(count(*)=0,-31,-3) regs from sm_resumo_vendas_finalizadoras WHERE YEAR(sDataRef) = sAno AND MONTH(sDataRef) = sMes) DAY));
                        DECLARE sDataExpira Varchar(10) DEFAULT CONCAT(date_format(DATE_ADD(NOW(), INTERVAL -3 MONTH),'%Y-%m'),'-01');
 DECLARE sTable Varchar(100) DEFAULT """"; DECLARE sMontaQuery LONGTEXT DEFAULT """"; DECLARE tab_logs 
                            CURSOR FOR 
                        	     SELECT TABLE_NAME from information_schema.tables where table_name like 'LOG%fin%' AND table_schema = DATABASE()
                                    and mid(TABLE_NAME,10,4) = CONCAT(sAno,sMes) and LENGTH(TABLE_NAME) = 13 ORDER BY TABLE_NAME; 
                        DECLARE CONTINUE HANDLER 
                        FOR NOT FOUND SET finished = 1;    
                        OPEN tab_logs;
                        getTabs: LOOP
                            FETCH tab_logs INTO sTable;
                                IF finished = 1 THEN 
                                    LEAVE getTabs;
                                END IF; set sMontaQuery = CONCAT(sMontaQuery,if(sMontaQuery <> """" ,"" union "",""""), ' Select 0 as origem,',mid(sTable,4,3),' fempresa, f.data, f.hora, f.caixa fcaixa, f.cupom fcupom,f.codigo fcodigo, f.descricao, sum(f.valor), sum(f.valorliq), f.operador from ',sTable, ' f where f.tipo = 3 and date(data) >= ''',sDataInicio,''' group by origem, data, fempresa, fcaixa, fcupom, fcodigo');
 set @sQuery = concat('replace into sm_resumo_vendas_finalizadoras ', sMontaQuery);
                            PREPARE stmt1 FROM @sQuery;
                            EXECUTE stmt1;
                            DEALLOCATE prepare stmt1;
                            set sMontaQuery = '';
                       END LOOP getTabs;
                       CLOSE tab_logs; 
                    set @sQuery = Concat('replace sm_resumo_vendas_finalizadoras SELECT 1 AS origem,fa7.fa7_empresa empresa, fa7.fa7_emis DATA, COALESCE(replace(fa7.fa7_horasaida,''__:__:__'',NULL),''08:00:00'') fhorasaida, 0 fcaixa,fa8.fa7_num fcupom,''NF'' codigo,''VendaNF'' descricao,SUM(fa8.fa8_vtotaldesc) valor,SUM(fa8.fa8_vtotaldesc) valorliq,9999 operador FROM fa8 LEFT JOIN fa7 ON fa8.FA7_NUM=fa7.FA7_NUM AND fa8.FA7_SERIE=fa7.FA7_SERIE AND fa8.fa7_empresa=fa7.fa7_empresa AND fa8.fa8_data=fa7.fa7_emis INNER JOIN cgh ON fa8.CGH_COD=cgh.CGH_COD AND cgh.cgh_venda = 1 AND cgh.cgh_finan = 1 WHERE fa7.nfe_transmitida = 1 AND fa7.FA7_STATUS <> ''C'' AND DATE(fa7.fa7_emis) >= ''',sDataInicio,''' GROUP BY DATA,empresa, fcaixa,fcupom');
	                PREPARE stmt1 FROM @sQuery;
	                EXECUTE stmt1;
                    set @sQuery = Concat('delete from sm_resumo_vendas_finalizadoras WHERE date(data) < ''',sDataExpira,'''');
                    PREPARE stmt1 FROM @sQuery ;
                    EXECUTE stmt1;
                    DEALLOCATE prepare stmt1;
                    END", false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarProcedureSmartMobAtuaResVendaProdutos(int tipoVenda_)
        {
            try
            {
                var nomeProcedure = tipoVenda_ == 1 ? "sm_Proc_Atualiza_Resumo_Vendas_Produtos" : "sm_Proc_Atualiza_Resumo_Vendas_Produtos_Cancelados";
                var tabelaResumo = tipoVenda_ == 1 ? "sm_resumo_vendas_produtos" : "sm_resumo_vendas_produtos_cancelados";
                var tipoVendaFiltro = tipoVenda_ == 1 ? 1 : 2;
                var comparador = tipoVenda_ == 1 ? "<>" : "=";
                var sql = @"CREATE PROCEDURE " + nomeProcedure + @"(IN `sDataRef` VARCHAR(10)) BEGIN 
                    DECLARE finished INTEGER DEFAULT 0;
                    DECLARE sAno Varchar(2) DEFAULT right(year(sDataRef),2);
                    DECLARE sMes Varchar(2) DEFAULT lpad(month(sDataRef),2,'0');";
                sql = sql + @"
 		 	  DECLARE sDataInicio Varchar(10) DEFAULT date(DATE_ADD(sDataRef,INTERVAL (select if(count(*)=0,-31,-3) regs from " + tabelaResumo + @" WHERE YEAR(sDataRef) = sAno AND MONTH(sDataRef) = sMes) DAY));
";
                sql = sql + @"  		  DECLARE sDataExpira Varchar(10) DEFAULT CONCAT(date_format(DATE_ADD(sDataRef,INTERVAL -3 MONTH),'%Y-%m'),'-01');
";
                sql = sql + @"  		  DECLARE sTable Varchar(100) DEFAULT """";
";
                sql = sql + @"  		  DECLARE sMontaQuery LONGTEXT DEFAULT """";
";
                sql = sql + @"  		  DECLARE tab_logs 
                        CURSOR FOR 
	                         SELECT TABLE_NAME from information_schema.tables where table_name like 'LOG%venda%' and mid(TABLE_NAME,12,4) = CONCAT(sMes,sAno) 
                             and LENGTH(TABLE_NAME) = 15 AND table_schema = DATABASE() ORDER BY TABLE_NAME; 
                    DECLARE CONTINUE HANDLER 
                        FOR NOT FOUND SET finished = 1;    
                        OPEN tab_logs;
                            getTabs: LOOP
                                FETCH tab_logs INTO sTable;
                                    IF finished = 1 THEN 
                                        LEAVE getTabs;
                                    END IF;";
                sql = sql + @" set sMontaQuery = CONCAT(sMontaQuery,if(sMontaQuery <> """","" union "",""""" + string.Format("), ' Select 0 as origem,', mid(sTable,4,3),' empresa, l.data, l.caixa, l.cupom, l.item, l.codprod es1_cod, l.codbusca es1_codbarra, p.es1_desc, l.total-l.desconto valorliq, l.quant," + @"round(l.es1_prcompra*l.quant,3), round(l.es1_prcusto*l.quant,3), l.cmv es1_pmz, l.margem, coalesce(p.es1_familia,0) as es1_familia, coalesce(p.es1_departamento,0) as es1_departamento, coalesce(p.es1_secao,0) as es1_secao, l.tributo, l.promo, l.es1_piscofins from ', sTable ,' l LEFT JOIN sm_resumo_es1p p ON l.codprod= p.es1_cod where l.tipo = {0} and date(data) >= ''',sDataInicio,'''');", tipoVendaFiltro);
                sql = sql + @" set @sQuery = concat('replace into " + tabelaResumo + @"', sMontaQuery);
                                PREPARE stmt1 FROM @sQuery;
                                EXECUTE stmt1;
                                DEALLOCATE prepare stmt1;
                                set sMontaQuery = '';
                        END LOOP getTabs;
                        CLOSE tab_logs;
                        set @sQuery = Concat('replace " + tabelaResumo + @" SELECT 1 as origem,fa7.fa7_empresa empresa, fa7.fa7_emis data, 0 fcaixa, fa8.fa7_num fcupom, fa8.FA8_ITEM fitem, fa8.ES1_COD, es1p.es1_codbarra, es1p.es1_desc, fa8.fa8_vtotaldesc valorliq, fa8.fa8_quant quant,fa8.es1_prcompra, fa8.es1_prcusto, fa8.es1_pmz, fa8.fa8_margem, es1p.es1_familia,es1p.es1_departamento,es1p.es1_secao, fa8.es1_tributacao, 0 promo, fa8.es1_piscofins From fa8 LEFT JOIN fa7 ON fa8.FA7_NUM=fa7.FA7_NUM AND fa8.FA7_SERIE=fa7.FA7_SERIE AND fa8.fa7_empresa=fa7.fa7_empresa AND fa8.fa8_data=fa7.fa7_emis LEFT JOIN es1p ON fa8.ES1_COD=es1p.es1_cod inner JOIN cgh ON fa8.CGH_COD=cgh.CGH_COD AND cgh.cgh_venda = 1 WHERE fa7.nfe_transmitida = 1 AND fa7.FA7_STATUS " + comparador + @" ''C'' and date(fa7.fa7_emis) >= ''', sDataInicio, ''' GROUP BY data,empresa, fcaixa,fcupom,fitem');
                        PREPARE stmt1 FROM @sQuery;
                        EXECUTE stmt1;
                        DEALLOCATE prepare stmt1;
                        set @sQuery = Concat('delete from " + tabelaResumo + @" WHERE date(data) < ''',sDataExpira,'''');
                        PREPARE stmt1 FROM @sQuery ;
                        EXECUTE stmt1;
                        DEALLOCATE prepare stmt1;
                    END";
                BaseModel.ExecutaQuery(sql, false);
            }
            catch (Exception)
            {

                throw;
            }
        }

        public static void CriarProcedureSmartMobExecutaRotinas()
        {
            try
            {
                BaseModel.ExecutaQuery(@"CREATE PROCEDURE sm_Proc_Executa_Rotinas_SmartMob() BEGIN
                    set @nRegs = (SELECT column_Name FROM information_schema.COLUMNS WHERE COLUMN_NAME = 'origem' AND  table_schema = DATABASE() AND TABLE_NAME = 'sm_resumo_vendas_finalizadoras' LIMIT 1);
                    if (@nRegs IS null) then SET @sQuery = ('drop table if exists sm_resumo_vendas_finalizadoras'); PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1; END if;		
                    set @nRegs = (SELECT column_Name FROM information_schema.COLUMNS WHERE COLUMN_NAME = 'origem' AND  table_schema = DATABASE() AND TABLE_NAME = 'sm_resumo_vendas_produtos' LIMIT 1);
                    if (@nRegs IS null) then SET @sQuery = ('drop table if exists sm_resumo_vendas_produtos'); PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1; END if;		
                    set @nRegs = (SELECT column_Name FROM information_schema.COLUMNS WHERE COLUMN_NAME = 'origem' AND  table_schema = DATABASE() AND TABLE_NAME = 'sm_resumo_vendas_produtos_cancelados' LIMIT 1);
                    if (@nRegs IS null) then SET @sQuery = ('drop table if exists sm_resumo_vendas_produtos_cancelados'); PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1; END if;		
                    set @sQuery = ('CREATE TABLE if not exists sm_resumo_vendas_produtos (`origem` TINYINT(4) NOT NULL DEFAULT ''0'', `empresa` SMALLINT(6) NOT NULL DEFAULT ''0'',
	                `data` DATE, `caixa` INT(11) NOT NULL DEFAULT ''0'', `cupom` INT(11) NOT NULL DEFAULT ''0'', `item` INT(11) NOT NULL, `es1_cod` INT(6) NOT NULL DEFAULT ''0'',
	                `es1_codbarra` VARCHAR(14) NULL DEFAULT NULL, `es1_desc` VARCHAR(60) NULL DEFAULT NULL, `valorliq` DECIMAL(16,3) NOT NULL DEFAULT ''0.000'', `quant` DECIMAL(16,5) NOT NULL DEFAULT ''0.00000'',
	                `es1_prcompra` DECIMAL(16,5) NULL DEFAULT ''0.00000'', `es1_prcusto` DECIMAL(16,5) NULL DEFAULT ''0.00000'', `es1_pmz` DECIMAL(16,5) NULL DEFAULT ''0.00000'',
	                `margem` DECIMAL(16,5) NULL DEFAULT ''0.00000'', `es1_familia` INT(6) NOT NULL DEFAULT ''0'', `es1_departamento` INT(6) NOT NULL DEFAULT ''0'', `es1_secao` INT(6) NOT NULL DEFAULT ''0'',
	                `tributo` VARCHAR(3) NOT NULL DEFAULT '''', `promo` INT(10) NOT NULL DEFAULT ''0'', `es1_piscofins` SMALLINT(2) NOT NULL DEFAULT ''1'',
	                PRIMARY KEY (`data`, `empresa`, `caixa`, `cupom`, `item`), INDEX `idx_optx_01` (`es1_cod`), INDEX `empresa` (`empresa`), INDEX `caixa` (`caixa`), INDEX `cupom` (`cupom`))
                    ENGINE=" + Ini.Engine + @"'); PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1;
                    set @sQuery = ('CREATE TABLE if not exists sm_resumo_vendas_produtos_cancelados (`origem` TINYINT(4) NOT NULL DEFAULT ''0'', `empresa` SMALLINT(6) NOT NULL DEFAULT ''0'',
	                `data` DATE, `caixa` INT(11) NOT NULL DEFAULT ''0'', `cupom` INT(11) NOT NULL DEFAULT ''0'', `item` INT(11) NOT NULL, `es1_cod` INT(6) NOT NULL DEFAULT ''0'',
	                `es1_codbarra` VARCHAR(14) NULL DEFAULT NULL, `es1_desc` VARCHAR(60) NULL DEFAULT NULL, `valorliq` DECIMAL(16,3) NOT NULL DEFAULT ''0.000'', `quant` DECIMAL(16,5) NOT NULL DEFAULT ''0.00000'',
	                `es1_prcompra` DECIMAL(16,5) NULL DEFAULT ''0.00000'', `es1_prcusto` DECIMAL(16,5) NULL DEFAULT ''0.00000'', `es1_pmz` DECIMAL(16,5) NULL DEFAULT ''0.00000'',
	                `margem` DECIMAL(16,5) NULL DEFAULT ''0.00000'', `es1_familia` INT(6) NOT NULL DEFAULT ''0'', `es1_departamento` INT(6) NOT NULL DEFAULT ''0'', `es1_secao` INT(6) NOT NULL DEFAULT ''0'',
	                `tributo` VARCHAR(3) NOT NULL DEFAULT '''', `promo` INT(10) NOT NULL DEFAULT ''0'', `es1_piscofins` SMALLINT(2) NOT NULL DEFAULT ''1'',
	                PRIMARY KEY (`data`, `empresa`, `caixa`, `cupom`, `item`), INDEX `idx_optx_01` (`es1_cod`), INDEX `empresa` (`empresa`), INDEX `caixa` (`caixa`), INDEX `cupom` (`cupom`))
                    ENGINE=" + Ini.Engine + @"'); PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1;
                    set @sQuery = ('CREATE TABLE if not exists sm_resumo_vendas_finalizadoras (`origem` TINYINT(4) NULL DEFAULT ''0'',`empresa` INT(3) NOT NULL DEFAULT ''0'', 	`data` DATE, `hora` TIME NULL DEFAULT NULL,
	                `caixa` INT(11) NOT NULL DEFAULT ''0'', `cupom` INT(11) NOT NULL DEFAULT ''0'', `codigo` VARCHAR(2) NOT NULL DEFAULT '''', `descricao` VARCHAR(20) NOT NULL DEFAULT '''',
	                `valor` DECIMAL(16,2) NOT NULL DEFAULT ''0.00'', `valorliq` DECIMAL(16,2) NOT NULL DEFAULT ''0.00'', `operador` VARCHAR(14) NOT NULL DEFAULT '''', PRIMARY KEY (`data`, `empresa`, `caixa`, `cupom`,`codigo`),
                    INDEX `empresa` (`empresa`), INDEX `data` (`data`), INDEX `cupom` (`cupom`), INDEX `caixa` (`caixa`)) COLLATE=''latin1_swedish_ci'' ENGINE=" + Ini.Engine + @"');
                    PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1;
                    set @sQuery = concat('CREATE TABLE if not exists sm_resumo_es1p LIKE es1p');
                    PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1; 
                    set @sQuery = concat('REPLACE sm_resumo_es1p SELECT * FROM es1p'); PREPARE stmt1 FROM @sQuery ; EXECUTE stmt1; DEALLOCATE prepare stmt1;
                    set @sMes3 = (SELECT COUNT(*) FROM sm_resumo_vendas_finalizadoras WHERE YEAR(DATA)=date_add(NOW(), interval -2 MONTH) AND month(DATA)=date_add(NOW(), interval -2 MONTH));
	                if (@sMes3 = 0) then call sm_Proc_Atualiza_Resumo_vendas_Finalizadora(date_format(date_add(NOW(), interval -2 MONTH),'%y-%m-%d')); call sm_Proc_Atualiza_Resumo_vendas_Produtos(date_format(date_add(NOW(), interval -2 MONTH),'%y-%m-%d')); call sm_Proc_Atualiza_Resumo_Vendas_Produtos_Cancelados(date_format(date_add(NOW(), interval -2 MONTH),'%y-%m-%d')); END if; 
	                SET @sMes2=(SELECT COUNT(*) FROM sm_resumo_vendas_finalizadoras WHERE YEAR(DATA)=date_add(NOW(), interval -1 MONTH) AND month(DATA)=date_add(NOW(), interval -1 MONTH));
	                if (@sMes2 = 0) then call sm_Proc_Atualiza_Resumo_vendas_Finalizadora(date_format(date_add(NOW(), interval -1 MONTH),'%y-%m-%d')); call sm_Proc_Atualiza_Resumo_vendas_Produtos(date_format(date_add(NOW(), interval -1 MONTH),'%y-%m-%d')); call sm_Proc_Atualiza_Resumo_Vendas_Produtos_Cancelados(date_format(date_add(NOW(), interval -1 MONTH),'%y-%m-%d')); END if; 
	                call sm_Proc_Atualiza_Resumo_vendas_Finalizadora(date_format(NOW(),'%y-%m-%d')); call sm_Proc_Atualiza_Resumo_vendas_Produtos(date_format(NOW(),'%y-%m-%d')); call sm_Proc_Atualiza_Resumo_Vendas_Produtos_Cancelados(date_format(NOW(),'%y-%m-%d')); END", false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarProcedureNappExecutaRotinas()
        {
            try
            {
                BaseModel.ExecutaQuery(@"create procedure sm_Proc_Executa_Rotinas_Napp() begin
                            call sm_Proc_Executa_Rotinas_SmartMob();
                            drop table if exists napp_resumo_vendas;
                            create table if not exists napp_resumo_vendas(
                            select x.empresa, cast(concat(x.data, ' ',  coalesce(max(c.hora), '')) as datetime) as data, cast(concat(x.caixa, '-', lpad(x.cupom, 9, '0')) as char) as id_venda, sum(x.totalvenda) - sum(x.cancelado) as total_venda, if (sum(x.cancelado) = sum(x.totalvenda) and sum(x.cancelado) > 0, 1, 0) as cancelado
                            from(
                            select a.empresa, a.data, a.caixa, a.cupom, round(sum(a.valorliq), 2) as totalvenda, 0 as cancelado
                            from sm_resumo_vendas_produtos a
                            where a.origem = 0
                            group by a.empresa, a.data, a.cupom, a.caixa union all
                            select b.empresa, b.data, b.caixa, b.cupom, round(sum(b.valorliq), 2) as totalvenda, round(sum(b.valorliq), 2) as cancelado
                            from sm_resumo_vendas_produtos_cancelados b
                            where b.origem = 0
                            group by b.empresa, b.data, b.cupom, b.caixa
                            ) as x
                            left join(
                            select distinct empresa, cupom, caixa, data, hora
                            from sm_resumo_vendas_finalizadoras
                            group by cupom, caixa, data, hora) c on x.empresa = c.empresa and x.data = c.data and x.cupom = c.cupom and x.caixa = c.caixa
                            group by x.empresa, x.data, x.caixa, x.cupom);
                            drop view if exists sm_view_vendasnapp;
                            create view sm_view_vendasnapp as (
                            select empresa, data, id_venda, total_venda, cancelado
                            from napp_resumo_vendas); end;", false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarViewSmartMobUsuarios()
        {
            try
            {
                BaseModel.ExecutaQuery(@"CREATE TABLE IF NOT EXISTS `sm_view_usuarios` (US_COD VARCHAR(10) NOT NULL, US_NOME VARCHAR(50) NULL, US_SIGLA VARCHAR(3) NULL, empresa BIGINT(20) NULL,senha VARCHAR(32) NOT NULL) ENGINE = " + Ini.Engine + @";
                DROP VIEW IF EXISTS `sm_view_usuarios`;
                DROP TABLE IF EXISTS `sm_view_usuarios`;
                CREATE ALGORITHM = UNDEFINED DEFINER =`adminlinear`@`localhost` SQL SECURITY DEFINER VIEW `sm_view_usuarios` AS SELECT e.emp_codigo AS US_COD,  LEFT(e.emp_fantasia, 30) AS US_NOME, e.emp_codigo AS empresa, LEFT(e.emp_cgc, 5) AS senha, e.emp_email email from empresa e ORDER BY e.emp_codigo LIMIT 1; ", true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static void SinalizarErroTriggersEpromo(Exception myEx)
        {
            if (EvneNex.DB.DBHelper.ExisteTextoString(myEx.Message, "yet support"))
            {
                string msg = "Não foi possível criar as triggers necessárias para o funcionamento do e - promo. ";

                msg += "Pode existir alguma trigger vinculada à tabela es1b que não pode ser deletada ou sobrescrita, ";

                msg += "verifique com o Desenvolvimento da Contoso Software. O processamento foi DESABILITADO.";

                var triggerPromo = new Processamento(58);

                triggerPromo.AtualizarProcessamento(triggerPromo.ProximoDataExecucao(), false);

                triggerPromo.RegistraFalha(new Exception(msg));
            }
            else
                throw myEx;
        }

        enum TipoVenda
        {
            Efetiva = 1,
            Cancelada = 2
        }
    }
}
