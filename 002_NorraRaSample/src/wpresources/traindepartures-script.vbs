' 発車案内 Web パーツの大域変数 (値は Web パーツが生成する定義で代入される)
Dim _WPQ_gintWaitTime, _WPQ_gstrEkitanURL, _WPQ_gstrTimeTable, _WPQ_gstrDisplayStyle
