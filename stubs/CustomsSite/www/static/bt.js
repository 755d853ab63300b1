/* Stand-in for the site's table plugin (bootstrap-table): only the methods the pages and the driving code use. */
(function ($) {
  function Table($el, opts) {
    this.$el = $el;
    var cols = opts.columns || [];
    if (cols.length && !$.isArray(cols[0])) cols = [cols];
    opts.columns = cols;
    opts.pageSize = opts.pageSize || 10;
    opts.pageNumber = 1;
    this.options = opts;
    this.data = opts.data || [];
    this.total = this.data.length;
    $el.wrap('<div class="bootstrap-table"><div class="fixed-table-container"><div class="fixed-table-body"></div></div></div>');
    this.$wrap = $el.closest('.bootstrap-table');
    this.$loading = $('<div class="fixed-table-loading" style="display:none">正在努力地加载数据中，请稍候</div>').insertBefore($el);
    this.$pager = $('<div class="fixed-table-pagination"><div class="pull-left pagination-detail"><span class="pagination-info"></span></div>' +
      '<div class="pull-right pagination"><ul class="pagination"></ul></div></div>').appendTo(this.$wrap);
    var self = this;
    this.$pager.on('click', 'li.page-item a', function (e) {
      e.preventDefault();
      var li = $(this).parent(), n = self.options.pageNumber, pages = self.pages();
      if (li.hasClass('page-pre')) n = Math.max(1, n - 1);
      else if (li.hasClass('page-next')) n = Math.min(pages, n + 1);
      else n = parseInt($(this).text(), 10) || 1;
      self.selectPage(n);
    });
    $el.on('change', 'tbody input[name=btSelectItem]', function () {
      var i = $(this).closest('tr').data('index');
      if (self.data[i]) self.data[i][self.stateField()] = this.checked;
    });
    this.render();
    if (opts.url) this.load();
  }
  Table.prototype.stateField = function () {
    var f = 'state';
    $.each(this.options.columns[0], function (_, c) { if (c.checkbox && c.field) f = c.field; });
    return f;
  };
  Table.prototype.pages = function () { return Math.max(1, Math.ceil(this.total / this.options.pageSize)); };
  Table.prototype.load = function () {
    var o = this.options, self = this;
    var params = { limit: o.pageSize, offset: (o.pageNumber - 1) * o.pageSize };
    if (o.queryParams) params = o.queryParams(params) || params;
    this.$loading.show();
    $.ajax({ url: o.url, data: params, dataType: 'json', headers: { 'X-Requested-With': 'XMLHttpRequest' } }).done(function (res) {
      self.data = res.rows || [];
      self.total = res.total || 0;
      self.$loading.hide();
      self.render();
      if (o.onLoadSuccess) o.onLoadSuccess(res);
    }).fail(function () { self.$loading.hide(); self.data = []; self.total = 0; self.render(); });
  };
  Table.prototype.selectPage = function (n) { this.options.pageNumber = n; if (this.options.url) this.load(); else this.render(); };
  Table.prototype.render = function () {
    var self = this, cols = this.options.columns[0], $el = this.$el;
    var head = '<thead><tr>';
    $.each(cols, function (_, c) { head += '<th data-field="' + (c.field || '') + '"' + (c.visible === false ? ' style="display:none"' : '') + '>' + (c.checkbox ? '<input name="btSelectAll" type="checkbox">' : (c.title || '')) + '</th>'; });
    head += '</tr></thead>';
    var rows = this.options.url ? this.data : this.data;
    var body = '<tbody>';
    if (!rows.length) body += '<tr class="no-records-found"><td colspan="' + cols.length + '">没有找到匹配的记录</td></tr>';
    $.each(rows, function (i, r) {
      body += '<tr data-index="' + i + '">';
      $.each(cols, function (_, c) {
        var v = c.field ? r[c.field] : '';
        if (v === undefined || v === null) v = '';
        var cell = c.checkbox ? '<input name="btSelectItem" type="checkbox"' + (r[self.stateField()] ? ' checked' : '') + '>' :
          (c.formatter ? c.formatter(v, r, i) : $('<div>').text(String(v)).html());
        body += '<td' + (c.visible === false ? ' style="display:none"' : '') + '>' + cell + '</td>';
      });
      body += '</tr>';
    });
    body += '</tbody>';
    $el.html(head + body);
    var o = this.options, from = this.total ? (o.pageNumber - 1) * o.pageSize + 1 : 0, to = Math.min(this.total, o.pageNumber * o.pageSize);
    if (!o.url) { from = this.total ? 1 : 0; to = this.total; }
    this.$pager.find('.pagination-info').text('显示第 ' + from + ' 到第 ' + to + ' 条记录，总共 ' + this.total + ' 条记录');
    var ul = this.$pager.find('ul.pagination').empty(), pages = this.pages();
    ul.append('<li class="page-item page-pre"><a class="page-link" href="#">‹</a></li>');
    for (var p = 1; p <= pages; p++) ul.append('<li class="page-item' + (p === o.pageNumber ? ' active' : '') + '"><a class="page-link" href="#">' + p + '</a></li>');
    ul.append('<li class="page-item page-next"><a class="page-link" href="#">›</a></li>');
  };
  var methods = {
    getData: function () { return this.data; },
    getSelections: function () { var f = this.stateField(); return $.grep(this.data, function (r) { return !!r[f]; }); },
    getOptions: function () { return this.options; },
    load: function (d) { this.data = $.isArray(d) ? d : (d && d.rows) || []; this.total = this.data.length; this.render(); },
    append: function (d) { this.data = this.data.concat($.isArray(d) ? d : [d]); this.total = this.data.length; this.render(); },
    prepend: function (d) { this.data = ($.isArray(d) ? d : [d]).concat(this.data); this.total = this.data.length; this.render(); },
    insertRow: function (p) { this.data.splice(p.index, 0, p.row); this.total = this.data.length; this.render(); },
    updateRow: function (p) { var a = $.isArray(p) ? p : [p], self = this; $.each(a, function (_, q) { if (self.data[q.index]) $.extend(self.data[q.index], q.row); }); this.render(); },
    removeAll: function () { this.data = []; this.total = 0; this.render(); },
    refresh: function (p) { if (p && p.query) this.options.extraQuery = p.query; if (this.options.url) { this.options.pageNumber = 1; this.load(); } else this.render(); },
    resetView: function () { },
    selectPage: function (n) { this.selectPage(n); },
    check: function (i) { var f = this.stateField(); if (this.options.singleSelect) $.each(this.data, function (_, r) { r[f] = false; }); if (this.data[i]) this.data[i][f] = true; this.render(); },
    uncheck: function (i) { var f = this.stateField(); if (this.data[i]) this.data[i][f] = false; this.render(); },
    checkAll: function () { var f = this.stateField(); $.each(this.data, function (_, r) { r[f] = true; }); this.render(); }
  };
  $.fn.bootstrapTable = function (opt) {
    var args = Array.prototype.slice.call(arguments, 1), ret;
    this.each(function () {
      var $t = $(this), t = $t.data('bootstrap.table');
      if (typeof opt === 'string') {
        if (!t || !methods[opt]) throw new Error('Unknown method: ' + opt);
        ret = methods[opt].apply(t, args);
      } else if (!t) {
        $t.data('bootstrap.table', new Table($t, $.extend({}, opt)));
      }
    });
    return ret === undefined ? this : ret;
  };
})(jQuery);
