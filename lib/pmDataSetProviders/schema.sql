-- definition
-- Configuration values (settings the original kept in the registry); absent rows take plain defaults.
CREATE TABLE config (
 name TEXT PRIMARY KEY,
 value TEXT
);

-- category: InstrumentType / enumInstrumentCategory value; price_source_id: enumPriceSource value.
CREATE TABLE instruments (
 instrument_id INTEGER PRIMARY KEY,
 symbol TEXT NOT NULL,
 symbol_root TEXT,
 description TEXT,
 exchange TEXT,
 category INTEGER NOT NULL DEFAULT 0,
 price_source_id INTEGER NOT NULL DEFAULT 0,
 point_value REAL NOT NULL DEFAULT 1,
 min_move REAL NOT NULL DEFAULT 0.01,
 base_currency TEXT NOT NULL DEFAULT 'USD',
 margin REAL NOT NULL DEFAULT 0,
 margin_type INTEGER NOT NULL DEFAULT 0,
 conversion_rate_id INTEGER NOT NULL DEFAULT 0,
 asset_class INTEGER NOT NULL DEFAULT 0,
 display_type INTEGER NOT NULL DEFAULT 0,
 investment_type INTEGER NOT NULL DEFAULT 0,
 session_start INTEGER NOT NULL DEFAULT 0,
 session_end INTEGER NOT NULL DEFAULT 0,
 regular_session TEXT
);

-- A price variable: one instrument at one compression / bar interval / volume type.
CREATE TABLE price_variables (
 price_id INTEGER PRIMARY KEY,
 instrument_id INTEGER NOT NULL,
 symbol TEXT,
 compression INTEGER NOT NULL,
 compression_name TEXT,
 interval INTEGER NOT NULL DEFAULT 0,
 volume_type INTEGER NOT NULL DEFAULT 0,
 session_template TEXT
);

CREATE TABLE price_bars (
 price_id INTEGER NOT NULL,
 bar_date TEXT NOT NULL,
 open REAL NOT NULL,
 high REAL NOT NULL,
 low REAL NOT NULL,
 close REAL NOT NULL,
 volume REAL NOT NULL DEFAULT 0,
 open_interest REAL NOT NULL DEFAULT 0,
 PRIMARY KEY (price_id, bar_date)
);

-- How to convert from_currency amounts into to_currency: one or two legs, each "symbol" of
-- "source" (price source id), inverted when inverse is 1.
CREATE TABLE exchange_rates (
 exchange_rate_id INTEGER PRIMARY KEY,
 from_currency TEXT NOT NULL,
 to_currency TEXT NOT NULL,
 symbol1 TEXT NOT NULL,
 source1 INTEGER NOT NULL DEFAULT 0,
 inverse1 INTEGER NOT NULL DEFAULT 0,
 symbol2 TEXT,
 source2 INTEGER,
 inverse2 INTEGER NOT NULL DEFAULT 0,
 UNIQUE (from_currency, to_currency)
);

-- Effective multipliers from_currency -> to_currency per date (written by
-- dspExecution.PrepareExchangeRates, read by dspCurrency): winning_rate for a profit, losing_rate for a loss.
CREATE TABLE exchange_rate_values (
 exchange_rate_id INTEGER NOT NULL,
 is_daily INTEGER NOT NULL,
 rate_date TEXT NOT NULL,
 winning_rate REAL NOT NULL,
 losing_rate REAL NOT NULL,
 PRIMARY KEY (exchange_rate_id, is_daily, rate_date)
);

-- Daily roll rates of a currency instrument (rate_date at midnight).
CREATE TABLE roll_rates (
 instrument_id INTEGER NOT NULL,
 rate_date TEXT NOT NULL,
 long_rate REAL NOT NULL DEFAULT 0,
 short_rate REAL NOT NULL DEFAULT 0,
 PRIMARY KEY (instrument_id, rate_date)
);

-- User plug-ins: type is an enumComponentType value; dll_class the full class name in dll_name.
CREATE TABLE components (
 component_id INTEGER PRIMARY KEY,
 name TEXT NOT NULL,
 description TEXT,
 type INTEGER NOT NULL,
 dll_name TEXT,
 dll_class TEXT
);

CREATE TABLE portfolios (
 portfolio_id INTEGER PRIMARY KEY,
 name TEXT NOT NULL,
 currency TEXT NOT NULL DEFAULT 'USD',
 intraday_trading INTEGER NOT NULL DEFAULT 0
);

-- compression: name (e.g. 'Daily', 'Minutes'); compression_id: enumCompression value;
-- intraday_minutes: bar interval of intraday groups.
CREATE TABLE strategy_groups (
 group_id INTEGER PRIMARY KEY,
 portfolio_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 compression TEXT,
 compression_id INTEGER NOT NULL,
 intraday_minutes INTEGER NOT NULL DEFAULT 0,
 volume_type INTEGER NOT NULL DEFAULT 0
);

-- Named group settings (the README lists the names, under Strategy-group settings).
CREATE TABLE strategy_group_settings (
 group_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 value TEXT,
 PRIMARY KEY (group_id, name)
);

-- Parameters of the group's ranking / money-management component (component_id).
CREATE TABLE group_component_parameters (
 parameter_id INTEGER PRIMARY KEY,
 group_id INTEGER NOT NULL,
 component_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 param_type INTEGER NOT NULL DEFAULT 0,
 value TEXT,
 ranged INTEGER NOT NULL DEFAULT 0,
 min_value REAL NOT NULL DEFAULT 0,
 max_value REAL NOT NULL DEFAULT 0,
 step REAL NOT NULL DEFAULT 0
);

CREATE TABLE instrument_lists (
 list_id INTEGER PRIMARY KEY,
 name TEXT NOT NULL
);

CREATE TABLE instrument_list_items (
 list_id INTEGER NOT NULL,
 instrument_id INTEGER NOT NULL,
 PRIMARY KEY (list_id, instrument_id)
);

CREATE TABLE group_instrument_lists (
 group_id INTEGER NOT NULL,
 list_id INTEGER NOT NULL,
 PRIMARY KEY (group_id, list_id)
);

-- Additional data series of a group (Data2, Data3, ...): compression is an enumCompressionTypes value.
-- The series is the trading instrument itself, or reference_instrument_id, or per trading
-- instrument the reference in reference_series_instruments.
CREATE TABLE reference_series (
 reference_series_id INTEGER PRIMARY KEY,
 group_id INTEGER NOT NULL,
 data_index INTEGER NOT NULL,
 override_default_interval INTEGER NOT NULL DEFAULT 0,
 compression INTEGER NOT NULL DEFAULT 0,
 minutes INTEGER NOT NULL DEFAULT 0,
 use_trading_instrument INTEGER NOT NULL DEFAULT 0,
 reference_instrument_id INTEGER
);

CREATE TABLE reference_series_instruments (
 reference_series_id INTEGER NOT NULL,
 trading_instrument_id INTEGER NOT NULL,
 reference_instrument_id INTEGER NOT NULL,
 use_default INTEGER NOT NULL DEFAULT 0,
 PRIMARY KEY (reference_series_id, trading_instrument_id)
);

-- strategy_type: enumStrategyType name (e.g. 'DLL_INTERFACE', 'EasyLanguage').
CREATE TABLE strategies (
 strategy_id INTEGER PRIMARY KEY,
 group_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 strategy_type TEXT NOT NULL,
 version TEXT,
 dll_name TEXT,
 dll_class TEXT
);

-- param_type: enumParamType value; value as invariant text; min/max/step when ranged (optimized).
CREATE TABLE strategy_parameters (
 parameter_id INTEGER PRIMARY KEY,
 strategy_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 param_type INTEGER NOT NULL DEFAULT 0,
 value TEXT,
 ranged INTEGER NOT NULL DEFAULT 0,
 min_value REAL NOT NULL DEFAULT 0,
 max_value REAL NOT NULL DEFAULT 0,
 step REAL NOT NULL DEFAULT 0
);

-- constraint_type: enumConstraintType value.
CREATE TABLE constraints (
 constraint_id INTEGER PRIMARY KEY,
 portfolio_id INTEGER NOT NULL,
 constraint_type INTEGER NOT NULL
);

CREATE TABLE constraint_parameters (
 parameter_id INTEGER PRIMARY KEY,
 constraint_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 param_type INTEGER NOT NULL DEFAULT 0,
 value TEXT,
 ranged INTEGER NOT NULL DEFAULT 0,
 min_value REAL NOT NULL DEFAULT 0,
 max_value REAL NOT NULL DEFAULT 0,
 step REAL NOT NULL DEFAULT 0
);

CREATE TABLE portfolio_stops (
 stop_id INTEGER PRIMARY KEY,
 portfolio_id INTEGER NOT NULL,
 component_id INTEGER NOT NULL
);

CREATE TABLE portfolio_stop_parameters (
 parameter_id INTEGER PRIMARY KEY,
 stop_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 param_type INTEGER NOT NULL DEFAULT 0,
 value TEXT,
 ranged INTEGER NOT NULL DEFAULT 0,
 min_value REAL NOT NULL DEFAULT 0,
 max_value REAL NOT NULL DEFAULT 0,
 step REAL NOT NULL DEFAULT 0
);

-- execution and results
-- An execution (one run of a portfolio) and its snapshot: the groups, instruments, parameters,
-- exchange rates and roll rates it runs with (dspExecution.PrepareExecution).
CREATE TABLE executions (
 execution_id INTEGER PRIMARY KEY,
 portfolio_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 execution_type TEXT,
 risk_free_rate REAL NOT NULL DEFAULT 0,
 initial_capital REAL NOT NULL DEFAULT 0,
 commission_desc TEXT,
 slippage_desc TEXT,
 excluded_instruments_desc TEXT,
 start_date TEXT,
 end_date TEXT,
 date_range_type INTEGER NOT NULL DEFAULT 0,
 number_of_periods INTEGER NOT NULL DEFAULT 0,
 intraday_trading INTEGER NOT NULL DEFAULT 0,
 results_saved INTEGER NOT NULL DEFAULT 1
);

-- The portfolio's groups in execution order (group_index 0, 1, ...).
CREATE TABLE execution_groups (
 execution_id INTEGER NOT NULL,
 group_index INTEGER NOT NULL,
 group_id INTEGER NOT NULL,
 PRIMARY KEY (execution_id, group_id)
);

-- The instruments a group trades in this execution, with the price variable at the group's compression.
CREATE TABLE execution_instruments (
 execution_id INTEGER NOT NULL,
 group_id INTEGER NOT NULL,
 instrument_id INTEGER NOT NULL,
 price_id INTEGER NOT NULL,
 PRIMARY KEY (execution_id, group_id, instrument_id)
);

-- A group's additional data series resolved per trading instrument; reference_price_id is the
-- reference instrument's price variable at the group's compression.
CREATE TABLE execution_references (
 execution_id INTEGER NOT NULL,
 group_id INTEGER NOT NULL,
 data_index INTEGER NOT NULL,
 override_default_interval INTEGER NOT NULL DEFAULT 0,
 compression INTEGER NOT NULL DEFAULT 0,
 minutes INTEGER NOT NULL DEFAULT 0,
 trading_instrument_id INTEGER NOT NULL,
 reference_instrument_id INTEGER NOT NULL,
 reference_price_id INTEGER NOT NULL
);

-- Parameters as the execution applies them. kind: strategy (owner_id = strategy_id), ranking and
-- mm (owner_id = component_id), constraint (group_id 0, owner_id = constraint type), stop
-- (group_id 1, owner_id = component_id). ranged = 1: optimized from min_value to max_value by step.
CREATE TABLE execution_parameters (
 execution_id INTEGER NOT NULL,
 kind TEXT NOT NULL,
 group_id INTEGER NOT NULL,
 owner_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 param_type INTEGER NOT NULL DEFAULT 0,
 value TEXT,
 ranged INTEGER NOT NULL DEFAULT 0,
 min_value REAL NOT NULL DEFAULT 0,
 max_value REAL NOT NULL DEFAULT 0,
 step REAL NOT NULL DEFAULT 0
);

-- The currency conversions the execution needs (one CurrencyExchangeRecord each).
CREATE TABLE execution_exchange_rates (
 execution_id INTEGER NOT NULL,
 exchange_rate_id INTEGER NOT NULL,
 is_daily INTEGER NOT NULL,
 base_symbol TEXT,
 exchange_symbol TEXT,
 inverse1 INTEGER NOT NULL DEFAULT 0,
 instrument_id1 INTEGER NOT NULL DEFAULT 0,
 symbol1 TEXT,
 price_id1 INTEGER NOT NULL DEFAULT 0,
 instrument_ask_id1 INTEGER NOT NULL DEFAULT 0,
 symbol_ask1 TEXT,
 price_ask_id1 INTEGER NOT NULL DEFAULT 0,
 inverse2 INTEGER NOT NULL DEFAULT 0,
 instrument_id2 INTEGER NOT NULL DEFAULT 0,
 symbol2 TEXT,
 price_id2 INTEGER NOT NULL DEFAULT 0,
 instrument_ask_id2 INTEGER NOT NULL DEFAULT 0,
 symbol_ask2 TEXT,
 price_ask_id2 INTEGER NOT NULL DEFAULT 0,
 PRIMARY KEY (execution_id, exchange_rate_id, is_daily)
);

CREATE TABLE execution_roll_rates (
 execution_id INTEGER NOT NULL,
 instrument_id INTEGER NOT NULL,
 symbol TEXT,
 PRIMARY KEY (execution_id, instrument_id)
);

-- Walk-forward out-of-sample periods and the parameters chosen for them.
CREATE TABLE execution_wf_periods (
 execution_id INTEGER NOT NULL,
 period INTEGER NOT NULL,
 start_date TEXT NOT NULL,
 end_date TEXT NOT NULL,
 parameters TEXT,
 PRIMARY KEY (execution_id, period)
);

-- One result of an execution (one iteration). saved = 0 while only pre-added (dspAnalysis.AddNew);
-- the summary columns are filled by SaveDetails.
CREATE TABLE analyses (
 analysis_id INTEGER PRIMARY KEY,
 execution_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 description TEXT,
 parameters TEXT,
 initial_capital REAL NOT NULL DEFAULT 0,
 intraday_trading INTEGER NOT NULL DEFAULT 0,
 currency_name TEXT,
 currency_symbol TEXT,
 currency_format TEXT,
 saved INTEGER NOT NULL DEFAULT 0,
 net_profit REAL,
 gross_profit REAL,
 gross_loss REAL,
 number_of_trades INTEGER,
 num_winning_trades INTEGER,
 num_losing_trades INTEGER,
 profit_factor REAL,
 average_trade REAL,
 max_trade_drawdown REAL,
 open_position_profit REAL,
 commission_paid REAL,
 sharpe_ratio REAL,
 annualized_sharpe_ratio REAL,
 compound_annual_return REAL,
 max_equity_drawdown REAL,
 max_equity_pct_drawdown REAL,
 k_ratio REAL
);

-- Named values of an analysis (SetInfoValue), as invariant text.
CREATE TABLE analysis_info (
 analysis_id INTEGER NOT NULL,
 name TEXT NOT NULL,
 value TEXT,
 PRIMARY KEY (analysis_id, name)
);

-- Report tables of an analysis: content is DataTable.WriteXml with its schema.
CREATE TABLE analysis_tables (
 analysis_id INTEGER NOT NULL,
 table_name TEXT NOT NULL,
 content TEXT NOT NULL,
 PRIMARY KEY (analysis_id, table_name)
);

-- Per-bar series of an analysis: kind group_equity / instrument_equity / instrument_price_changes,
-- item_id the group or instrument; data the Doubles (8 bytes each, little-endian).
CREATE TABLE analysis_series (
 analysis_id INTEGER NOT NULL,
 kind TEXT NOT NULL,
 item_id INTEGER NOT NULL,
 data BLOB NOT NULL,
 PRIMARY KEY (analysis_id, kind, item_id)
);
