# VRP の R 起動スクリプト: R サーバが起動時に読み込む

# R の最後のエラーメッセージ
vrp.getErrMsg <- function() sub("\n$", "", geterrmessage())
