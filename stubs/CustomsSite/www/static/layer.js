/* Stand-in for the site's dialog plugin (layui layer): open, close and closeAll, with its layer markup. */
(function ($) {
  var times = 0;
  window.layer = {
    // options: title, content (html), btn (texts), yes (first button; without it the button closes the layer)
    open: function (o) {
      var i = ++times;
      var $l = $('<div class="layui-layer layui-layer-page" type="page"></div>').attr({ times: i, id: 'layui-layer' + i }).css('z-index', 19891014 + i);
      $('<div class="layui-layer-title"></div>').text(o.title || '信息').appendTo($l);
      $('<div class="layui-layer-content"></div>').html(o.content || '').appendTo($l);
      $('<span class="layui-layer-setwin"><a class="layui-layer-ico layui-layer-close" href="javascript:;">×</a></span>').appendTo($l);
      if (o.btn) {
        var $b = $('<div class="layui-layer-btn"></div>').appendTo($l);
        $.each([].concat(o.btn), function (k, t) { $('<a href="javascript:;"></a>').addClass('layui-layer-btn' + k).text(t).appendTo($b); });
        $b.on('click', 'a', function () { if ($(this).index() === 0 && o.yes) o.yes(i, $l); else layer.close(i); });
      }
      $l.find('.layui-layer-close').on('click', function () { layer.close(i); });
      $l.appendTo('body');
      return i;
    },
    close: function (i) { $('.layui-layer[times="' + i + '"]').remove(); },
    closeAll: function () { $('.layui-layer').remove(); }
  };
})(jQuery);
