''' <summary>
''' Defines an eval contract that returns a Double from a PropertyHolder, plus numbered binary and
''' unary operator codes.
''' </summary>
Public Interface SyntaxBase
    Function eval(ByVal prop As PropertyHolder) As Double
End Interface

Public Enum BinaryOperator
    BIN_AND = 1
    BIN_OR
    BIN_XOR
    BIN_PLUS = 6
    BIN_MINUS
    BIN_MUL
    BIN_DIV
    BIN_MOD
    BIN_ASSIGN
    BIN_EXP
End Enum


Public Enum UnaryOperator
    UN_NOT = 1
    UN_NEG
End Enum
